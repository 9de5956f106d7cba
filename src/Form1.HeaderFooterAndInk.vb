' Handles three editing features of the main form plus its language menu. Flattening commits any
' open field editor, snapshots the document with the editor's objects folded in, and rewrites it
' through a stamper that turns form fields into page content. Header/footer text is stamped onto
' pages inside comment markers, and its settings are stored as JSON under a catalog key, so a
' later run can find the blocks, strip them and replace them. Pen and highlighter strokes arrive
' as viewer events, become ink objects in the editor manager, and get matching undo commands whose
' refresh actions redraw the affected page.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing.Drawing2D
Imports System.Text.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Form fields"

    ' Form fields of the document, and the values the user typed in to a
    ' not-yet-accepted field editor. These pending values are written into the
    ' file together with the rest of the changes when saving.

    ' Jump to the next/previous editable form field.
    Private Sub NavigateFormField(current As PdfFormWidget, forward As Boolean)
        ' Only editable text fields take part, and each field can contribute several widgets;
        ' ordering by page and then tab index gives the cycle that Tab and Shift+Tab follow.
        Dim widgets = formFields.
            Where(Function(f) f.FieldType = PdfFormFieldType.Text AndAlso
                             Not f.IsReadOnly).
            SelectMany(Function(f) f.Widgets).
            OrderBy(Function(w) w.PageIndex).
            ThenBy(Function(w) w.TabIndex).
            ToList()
        If widgets.Count = 0 OrElse continuousViewer Is Nothing Then Return
        Dim index = widgets.IndexOf(current)
        ' A widget not in the list, such as one belonging to a read-only field, starts the cycle
        ' at an end: forward gives -1, so the next index is 0 (the first widget), and backward
        ' gives 0, so the next index is the last widget.
        If index < 0 Then index = If(forward, -1, 0)
        Dim nextIndex As Integer
        If forward Then
            ' Wraps around: with 3 widgets, forward from index 2 gives (2+1) Mod 3 = 0.
            nextIndex = (index + 1) Mod widgets.Count
        Else
            ' Adding Count before Mod keeps the result non-negative: backward from index 0 with 3
            ' widgets gives (0-1+3) Mod 3 = 2.
            nextIndex = (index - 1 + widgets.Count) Mod widgets.Count
        End If
        continuousViewer.BeginFormFieldEdit(widgets(nextIndex))
    End Sub

    ' Writes values the user typed in (and not yet accepted) onto the fields in
    ' the copy that will be written.
    Private Sub ApplyFormValuesToStamper(stamper As PdfStamper)
        ' A field editor that is still open holds the most recent values.
        PdfPageView.CommitActiveFormEditor()
        ' The open editor was committed just above, so an empty dictionary here means nothing at
        ' all was typed.
        If pendingFormValues.Count = 0 Then Return
        Dim acroFields = stamper.AcroFields
        If acroFields Is Nothing Then Return
        ' Each value sits in its own Try, so one rejected field does not stop the remaining values
        ' from being written.
        For Each pair In pendingFormValues
            Try
                acroFields.SetField(pair.Key, pair.Value)
            Catch
                ' Field no longer present or new value not accepted.
            End Try
        Next
    End Sub

    ' Bakes the form fields into the pages ("flatten"): fold the typed-in values
    ' into the page content, remove the widgets and the whole AcroForm, so the
    ' PDF is no longer a filling-in form.
    Private Sub FlattenFormFields()
        If Not EnsureCanEdit("Flattening form fields") Then Return
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse
           pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Return

        ' Fold the values of a still-open field editor into the pending ones.
        PdfPageView.CommitActiveFormEditor()
        If Not HasFormFields Then
            MessageBox.Show(Me, Localization.Tr("This PDF has no form fields."),
                            Localization.Tr("Flatten Form Fields"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Button2 makes No the default answer, so pressing Enter does not flatten by accident.
        Dim answer = MessageBox.Show(Me,
            Localization.Tr("The filled-in values become a fixed part of the pages.") & Environment.NewLine &
            Localization.Tr("The form fields can no longer be changed (also not in other programs).") & Environment.NewLine &
            Environment.NewLine &
            Localization.Tr("This cannot be undone with Undo. Continue?"),
            Localization.Tr("Flatten Form Fields"),
            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If answer <> DialogResult.Yes Then Return

        ' The page the viewer shows is taken before the rewrite so the reloaded document can open
        ' on that same page.
        Dim shownPage = currentPageIndex
        If continuousViewer IsNot Nothing Then shownPage = continuousViewer.ActivePageIndex

        Dim sourcePath As String = Nothing
        ' A GUID in the name keeps concurrent or repeated flattens from colliding on one temporary
        ' file.
        Dim tempPath = IO.Path.Combine(QuataviaTemp.SessionFolder,
            "quatavia_temp_flatten_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing
        Try
            ' The changes made in the editor (notes, signatures, ...) are folded
            ' in as well - that way flattening bakes those in too.
            sourcePath = CreateEditableDocumentSnapshot()
            reader = New PdfReader(sourcePath)
            Using output As New IO.FileStream(tempPath,
                                             IO.FileMode.Create,
                                             IO.FileAccess.Write,
                                             IO.FileShare.None)
                ' The stamper reads from the snapshot and writes only to the temporary file, so
                ' the open document stays untouched until the rewrite has succeeded.
                stamper = New PdfStamper(reader, output)
                ' With RotateContents off, iText adds no rotation transform for rotated pages; the
                ' flattened field appearances keep the coordinates they already have.
                stamper.RotateContents = False
                ' true = flatten: the filled-in values become part of the page
                ' content and the widgets + AcroForm are removed.
                stamper.FormFlattening = True
                stamper.Close()
                ' Clearing the variable after Close keeps the Finally block from closing the
                ' stamper a second time; the reader is handled the same way below.
                stamper = Nothing
            End Using
            reader.Close()
            reader = Nothing

            ' Pending values are now part of the page content and the fields are gone, so keeping
            ' them would try to write them to fields that no longer exist.
            pendingFormValues.Clear()
            ReplaceCurrentPdfAfterPageChange(tempPath, shownPage)
            ' Undo history is cleared because earlier steps refer to a document state that has
            ' just been replaced.
            If undoRedoManager IsNot Nothing Then undoRedoManager.Clear()
            UpdateFormTitle()
        Catch ex As Exception
            MessageBox.Show(Me,
                Localization.Tr("Flattening the form fields failed:") & Environment.NewLine & Environment.NewLine &
                ex.Message,
                Localization.Tr("Flatten Form Fields"),
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If stamper IsNot Nothing Then
                Try : stamper.Close() : Catch : End Try
            End If
            If reader IsNot Nothing Then
                Try : reader.Close() : Catch : End Try
            End If
            ' The temporary output and the snapshot are deleted on success and on failure alike;
            ' any error while deleting is ignored.
            If IO.File.Exists(tempPath) Then
                Try : IO.File.Delete(tempPath) : Catch : End Try
            End If
            If Not String.IsNullOrWhiteSpace(sourcePath) AndAlso IO.File.Exists(sourcePath) Then
                Try : IO.File.Delete(sourcePath) : Catch : End Try
            End If
        End Try
    End Sub

#End Region

#Region "Header and Footer"

    ' Catalog key with the settings that were used for the header/footer.
    ' A printable ASCII name that is unlikely to occur in other PDFs.
    Private Shared ReadOnly NameQuataViaHeaderFooter As New PdfName("QuataViaHeaderFooter")

    ' Markers that wrap every header/footer block so it can be removed again.
    Private Const HeaderFooterBegin As String = "%RdHHF-begin"
    ''' <summary>
    ''' Both markers begin with '%', which starts a PDF comment, so viewers ignore them but they
    ''' stay in the stream bytes, where StripHeaderFooter can search for them.
    ''' </summary>
    Private Const HeaderFooterEnd As String = "%RdHHF-end"

    ' The settings that are currently in use in the open document. Nothing means
    ' none. This way we know whether the document already has a header and
    ' footer from this program.

    ' Reads the settings that may be in the catalog. Nothing if there are none.
    Private Shared Function ReadDocumentHeaderFooter(reader As PdfReader) As HeaderFooterSettings
        ' A missing key returns Nothing, and so does any failure, such as a JSON string that no
        ' longer matches HeaderFooterSettings; both are treated as "no header/footer present".
        Try
            Dim value = reader.Catalog.GetAsString(NameQuataViaHeaderFooter)
            If value Is Nothing Then Return Nothing
            Return JsonSerializer.Deserialize(Of HeaderFooterSettings)(value.ToUnicodeString())
        Catch
            Return Nothing
        End Try
    End Function

    ' Starting point for a new header/footer: the settings from the last time,
    ' or else a standard footer line.
    Private Function LoadHeaderFooterSettings() As HeaderFooterSettings
        Try
            ' An empty string means no header/footer has been saved before; broken JSON is
            ' swallowed by the Catch and also falls back to the default footer.
            Dim json = AppSettings.GetString("HeaderFooter", "")
            If json <> "" Then
                Dim settings = JsonSerializer.Deserialize(Of HeaderFooterSettings)(json)
                If settings IsNot Nothing Then Return settings
            End If
        Catch
        End Try
        ' The default centres one footer line whose << >> tokens are filled in by settings.Expand
        ' for each page.
        Return New HeaderFooterSettings With
               {.FooterCenter = Localization.Pick("Page <<p>> of <<n>>", "Pagina <<p>> van <<n>>")}
    End Function

    ' Add a header or footer with page numbers.
    ' If the document has already got a header/footer from this program, then
    ' this is all removed and replaced by a new one.
    Private Sub AddHeaderFooter()
        If Not IsDocumentOpen() OrElse Not EnsureCanEdit("Adding header and footer") Then Return
        ' If the document already carries settings, the dialog opens with them, so editing keeps
        ' the current layout instead of the last-used one.
        Dim hadHeaderFooter = documentHeaderFooter IsNot Nothing
        Dim settings As HeaderFooterSettings
        Using form As New HeaderFooterForm(If(hadHeaderFooter,
                                              documentHeaderFooter,
                                              LoadHeaderFooterSettings()),
                                           pdfRenderer.PageCount,
                                           IO.Path.GetFileName(currentFilePath),
                                           Me.Font)
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
            settings = form.ToSettings()
        End Using
        ' Remember the settings for next time, without the page range.
        Try
            ' Serializing and deserializing makes an independent copy, so resetting its page range
            ' below does not change the settings about to be written.
            Dim lastSettings = JsonSerializer.Deserialize(Of HeaderFooterSettings)(
                JsonSerializer.Serialize(settings))
            ' FromPage 1 with ToPage 0 means all pages, because WriteHeaderFooter treats a ToPage
            ' of zero or less as the last page.
            lastSettings.FromPage = 1
            lastSettings.ToPage = 0
            AppSettings.SetString("HeaderFooter", JsonSerializer.Serialize(lastSettings))
        Catch
        End Try
        Dim fileName = IO.Path.GetFileName(currentFilePath)
        LoadNavigation(False)
        Dim json = JsonSerializer.Serialize(settings)
        ' StripHeaderFooter runs before WriteHeaderFooter, so running this again replaces the
        ' earlier blocks instead of stacking new text on top of them.
        If RewriteActivePdf(
            Sub(reader, stamper)
                StripHeaderFooter(reader)
                WriteHeaderFooter(reader, stamper, settings, fileName)
                ' The settings are stored as a Unicode PDF string, which ReadDocumentHeaderFooter
                ' reads back with ToUnicodeString.
                reader.Catalog.Put(NameQuataViaHeaderFooter, New PdfString(json, PdfObject.TEXT_UNICODE))
            End Sub) Then
            ' The in-memory settings change only when the rewrite reports success, so they stay in
            ' step with the file.
            documentHeaderFooter = settings
        End If
    End Sub

    ' Writes the header and footer into a PDF that is being saved.
    Private Shared Sub WriteHeaderFooter(reader As PdfReader,
                                         stamper As PdfStamper,
                                         settings As HeaderFooterSettings,
                                         fileName As String)
        ' With RotateContents on, over-content coordinates follow the page as it is displayed, so
        ' the text appears upright on rotated pages.
        stamper.RotateContents = True
        Dim font = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
        Dim color = Drawing.Color.FromArgb(settings.ColorArgb)
        ' The font size is raised to at least 4 points.
        Dim fontSize = Math.Max(4.0F, settings.FontSize)
        ' Converts millimetres to PDF points (72 per inch, 25.4 mm per inch): 10 mm gives 10 /
        ' 25.4 * 72 ≈ 28.35 pt.
        Dim margin = settings.MarginMm / 25.4F * 72
        Dim totalPages = reader.NumberOfPages
        ' A ToPage of zero or less means the last page, and a value past the end is cut off:
        ' ToPage 50 in a 12-page document gives 12.
        Dim toPage = If(settings.ToPage <= 0, totalPages, Math.Min(totalPages, settings.ToPage))
        Dim fromPage = Math.Max(1, settings.FromPage)
        For pageNumber = fromPage To toPage
            If settings.SkipFirstPage AndAlso pageNumber = 1 Then Continue For
            ' Numbering counts from fromPage: with FromPage 3 and StartNumber 1, page 3 shows 1
            ' and page 5 shows 3. A skipped first page still counts, so page 2 shows StartNumber+1
            ' when FromPage is 1.
            Dim number = settings.StartNumber + (pageNumber - fromPage)
            ' The box of the visible part of the page, also when rotated ...
            Dim box = If(reader.GetPageRotation(pageNumber) = 0,
                         reader.GetCropBox(pageNumber),
                         reader.GetPageSizeWithRotation(pageNumber))
            ' left, center and right across the text width.
            Dim left = box.Left + margin
            ' The centre ignores the margin; text there is centre-aligned on the middle of the
            ' box.
            Dim center = (box.Left + box.Right) / 2
            Dim right = box.Right - margin
            ' The header baseline sits 0.8 of the font size below the top margin so the letters
            ' stay inside it: with top 842, margin 28.35 and size 10 it is 842 - 28.35 - 8 =
            ' 805.65.
            Dim headerY = box.Top - margin - fontSize * 0.8F
            ' The footer baseline sits on the bottom margin.
            Dim footerY = box.Bottom + margin
            ' A new line first, so the code starts at the beginning of a line.
            Dim canvas = stamper.GetOverContent(pageNumber)
            ' The comment marker only ends at a line break, so a newline is needed both before it
            ' and after it; otherwise earlier or later operators on the same line would be
            ' swallowed into the comment.
            canvas.SetLiteral(vbLf & HeaderFooterBegin & vbLf)
            ' SaveState/RestoreState keep the fill colour from reaching content stamped later on
            ' this page.
            canvas.SaveState()
            canvas.BeginText()
            canvas.SetFontAndSize(font, fontSize)
            canvas.SetRgbColorFill(color.R, color.G, color.B)
            Dim showText As Action(Of String, Integer, Single, Single) =
                Sub(template, align, x, y)
                    ' Each of the six slots is expanded separately, and a slot that expands to an
                    ' empty string draws nothing.
                    Dim text = settings.Expand(template, number, totalPages, fileName)
                    If text = "" Then Return
                    ' The align codes used below are 0 for left, 1 for centre and 2 for right; any
                    ' other value draws left-aligned.
                    Select Case align
                        Case 1 : canvas.ShowTextAligned(PdfContentByte.ALIGN_CENTER, text, x, y, 0)
                        Case 2 : canvas.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, text, x, y, 0)
                        Case Else : canvas.ShowTextAligned(PdfContentByte.ALIGN_LEFT, text, x, y, 0)
                    End Select
                End Sub
            showText(settings.HeaderLeft, 0, left, headerY)
            showText(settings.HeaderCenter, 1, center, headerY)
            showText(settings.HeaderRight, 2, right, headerY)
            showText(settings.FooterLeft, 0, left, footerY)
            showText(settings.FooterCenter, 1, center, footerY)
            showText(settings.FooterRight, 2, right, footerY)
            canvas.EndText()
            canvas.RestoreState()
            ' The end marker is written after RestoreState, so everything between the two markers,
            ' graphics state included, is removed together.
            canvas.SetLiteral(vbLf & HeaderFooterEnd & vbLf)
        Next
    End Sub

    ' Remove the header and footer from the document. Only text blocks with the
    ' markers from this program are removed.
    Private Sub RemoveHeaderFooter()
        If Not IsDocumentOpen() OrElse Not EnsureCanEdit("Adding header and footer") Then Return
        Dim removed = 0
        LoadNavigation(False)
        Dim done = RewriteActivePdf(
            Sub(reader, stamper)
                ' Blocks are counted before the catalog key is removed; the key is dropped even
                ' when no blocks were found.
                removed = StripHeaderFooter(reader)
                reader.Catalog.Remove(NameQuataViaHeaderFooter)
            End Sub)
        If done Then documentHeaderFooter = Nothing
        ' A successful rewrite that removed nothing gets an information message, so the user knows
        ' the document had no marked blocks.
        If done AndAlso removed = 0 Then
            MessageBox.Show(Me, Localization.Pick(
                "No header or footer added by Mesurio PDF was found.",
                "Er is geen kop- of voettekst gevonden die door Mesurio PDF is toegevoegd."),
                Localization.Pick("Remove Header and Footer",
                "Kop- en voettekst verwijderen"),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' Removes every header and footer block (between the markers) from all
    ' pages, so this does not touch any other text. Returns the number of
    ' removed blocks.
    Private Shared Function StripHeaderFooter(reader As PdfReader) As Integer
        ' Code page 28591 (ISO-8859-1) maps every byte to one character and back unchanged, so
        ' binary or non-ASCII bytes elsewhere in the stream survive the text search and rewrite.
        Dim encoding = System.Text.Encoding.GetEncoding(28591)
        Dim removedCount = 0
        For pageNumber = 1 To reader.NumberOfPages
            ' /Contents can be a single stream or an array of streams, and both forms are
            ' collected into one list.
            Dim contents = PdfReader.GetPdfObject(
                reader.GetPageN(pageNumber).Get(PdfName.Contents))
            Dim streams As New List(Of PrStream)
            Dim singleStream = TryCast(contents, PrStream)
            If singleStream IsNot Nothing Then
                streams.Add(singleStream)
            Else
                Dim contentArray = TryCast(contents, PdfArray)
                If contentArray IsNot Nothing Then
                    For index = 0 To contentArray.Size - 1
                        Dim stream = TryCast(PdfReader.GetPdfObject(contentArray(index)), PrStream)
                        If stream IsNot Nothing Then streams.Add(stream)
                    Next
                End If
            End If
            For Each stream In streams
                Dim data As Byte()
                Try
                    ' GetStreamBytes returns the decoded stream data; a stream that cannot be
                    ' decoded is skipped and left untouched.
                    data = PdfReader.GetStreamBytes(stream)
                Catch
                    Continue For
                End Try
                Dim text = encoding.GetString(data)
                ' Streams without a begin marker are neither rewritten nor given new data.
                If text.IndexOf(HeaderFooterBegin, StringComparison.Ordinal) < 0 Then Continue For
                Dim changed = False
                While True
                    Dim begin = text.IndexOf(HeaderFooterBegin, StringComparison.Ordinal)
                    If begin < 0 Then Exit While
                    ' The end marker is searched only from the begin marker onward; a begin
                    ' without an end stops the loop and leaves the rest of the stream as it is.
                    Dim finish = text.IndexOf(HeaderFooterEnd, begin, StringComparison.Ordinal)
                    If finish < 0 Then Exit While
                    ' Each pass cuts from the begin marker through the end of the end marker, and
                    ' each cut counts as one block, so a page stamped twice counts 2.
                    text = text.Substring(0, begin) &
                           text.Substring(finish + HeaderFooterEnd.Length)
                    changed = True
                    removedCount += 1
                End While
                ' Only changed streams get new data, written back in the same one-byte encoding.
                If changed Then stream.SetData(encoding.GetBytes(text))
            Next
        Next
        Return removedCount
    End Function

#End Region

#Region "Pen and highlighter"

    ''' <summary>
    ''' Percentage opacity for highlighter strokes; it becomes 0.4 when exported.
    ''' </summary>
    Private Const HIGHLIGHTER_OPACITY As Integer = 40

    Private Sub CreateInkToolButtons()
        ' The pen button doubles as a flag that the buttons already exist, so repeated calls do
        ' not add duplicate buttons or handlers.
        If btnToolPen IsNot Nothing Then Return

        ' Size and tab index are copied from the rectangle tool button so the new buttons match
        ' the existing toolbox.
        btnToolPen = New Button With
            {
                .Name = "btnToolPen",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("pen"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

        btnToolHighlighter = New Button With
            {
                .Name = "btnToolHighlighter",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("highlighter"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

        AddHandler btnToolPen.Click, AddressOf btnToolPen_Click
        AddHandler btnToolHighlighter.Click, AddressOf btnToolHighlighter_Click

        pnlToolbox.Controls.Add(btnToolPen)
        pnlToolbox.Controls.Add(btnToolHighlighter)
    End Sub

    Private Sub btnToolPen_Click(sender As Object, e As EventArgs)
        ' Pen and highlighter share the Ink tool; the flag is set before SetEditorTool so anything
        ' reacting to the tool change sees which variant is active.
        currentInkIsHighlighter = False
        SetEditorTool(EditorTool.Ink, True)
    End Sub

    Private Sub btnToolHighlighter_Click(sender As Object, e As EventArgs)
        currentInkIsHighlighter = True
        SetEditorTool(EditorTool.Ink, True)
    End Sub

    Private Sub UpdateInkToolButtons()
        If btnToolPen Is Nothing Then Return

        ' Exactly one of the two buttons shows as active while the Ink tool is on, chosen by the
        ' highlighter flag.
        ApplyToolButtonState(btnToolPen, currentEditorTool = EditorTool.Ink AndAlso Not currentInkIsHighlighter)

        ApplyToolButtonState(btnToolHighlighter, currentEditorTool = EditorTool.Ink AndAlso currentInkIsHighlighter)
    End Sub

    Private Sub ApplyInkPreview()
        If continuousViewer Is Nothing Then Return

        If currentInkIsHighlighter Then
            ' The live preview uses the same colour, width and opacity that
            ' ContinuousViewer_InkDrawCompleted gives the finished stroke.
            continuousViewer.SetInkPreview(currentHighlighterColor, currentHighlighterWidth, HIGHLIGHTER_OPACITY)
        Else
            continuousViewer.SetInkPreview(currentPenColor, currentPenWidth, 100)
        End If
    End Sub

    Private Sub WireInkViewerEvents()

        AddHandler continuousViewer.InkDrawCompleted, AddressOf ContinuousViewer_InkDrawCompleted
        AddHandler continuousViewer.InkSelected, AddressOf ContinuousViewer_InkSelected
        AddHandler continuousViewer.InkMoved, AddressOf ContinuousViewer_InkMoved
    End Sub

    ''' <summary>
    ''' The page index is captured for the undo commands, and the viewer is checked at the moment
    ''' the action runs, because undo may happen after the viewer is gone.
    ''' </summary>
    Private Function CreateInkRefreshAction(pageIndex As Integer) As Action
        Return Sub()
                   If continuousViewer Is Nothing Then Return
                   continuousViewer.RefreshEditorObjects(pageIndex)
               End Sub
    End Function

    Private Sub ContinuousViewer_InkDrawCompleted(pageIndex As Integer, points As List(Of Drawing.PointF))
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        ' An empty stroke is dropped, so it creates no object and no undo step.
        If points Is Nothing OrElse points.Count = 0 Then Return


        Dim ink As New InkObject With {.PageIndex = pageIndex}

        ' The points are copied into a new list so the stroke does not share a list with the
        ' viewer; each finished drawing becomes one ink object with a single stroke.
        ink.Strokes.Add(New List(Of Drawing.PointF)(points))

        If currentInkIsHighlighter Then
            ink.IsHighlighter = True
            ink.LineColor = currentHighlighterColor
            ink.LineWidth = currentHighlighterWidth
            ink.Opacity = HIGHLIGHTER_OPACITY
        Else
            ink.IsHighlighter = False
            ink.LineColor = currentPenColor
            ink.LineWidth = currentPenWidth
            ink.Opacity = 100
        End If

        ' The object's X, Y, Width and Height come from the stroke bounds, so hit-testing and
        ' selection cover the drawn area.
        Dim bounds = ink.GetBounds()
        ink.X = bounds.X
        ink.Y = bounds.Y
        ink.Width = bounds.Width
        ink.Height = bounds.Height

        editorManager.AddObject(ink)

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New AddInkCommand(
            editorManager, ink, CreateInkRefreshAction(pageIndex)))
        End If

        If continuousViewer IsNot Nothing Then
            continuousViewer.RefreshEditorObjects(pageIndex)
        End If
    End Sub

    Private Sub ContinuousViewer_InkSelected(ink As InkObject)

        selectedInk = ink

        If ink IsNot Nothing Then
            ' Selecting ink clears every other selection kind, so the properties panel shows only
            ' one object; a Nothing argument leaves the others as they are.
            selectedNote = Nothing
            selectedLine = Nothing
            selectedFreeArrow = Nothing
            selectedRectangle = Nothing
            selectedText = Nothing
            selectedImage = Nothing
        End If

        UpdatePropertiesPanel()
    End Sub

    Private Sub ContinuousViewer_InkMoved(ink As InkObject,
                                          oldStrokes As List(Of List(Of Drawing.PointF)),
                                          newStrokes As List(Of List(Of Drawing.PointF)))

        If ink Is Nothing OrElse editorManager Is Nothing Then Return

        ' The viewer has already moved the strokes, so this only marks the document modified and
        ' records old and new strokes for undo, with colour and width unchanged.
        editorManager.Document.IsModified = True

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New EditInkCommand(
            editorManager,
            ink.Id,
            oldStrokes,
            ink.LineColor,
            ink.LineWidth,
            newStrokes,
            ink.LineColor,
            ink.LineWidth,
            If(ink.IsHighlighter, Localization.Tr("Change highlight"), Localization.Tr("Change drawing")),
            CreateInkRefreshAction(ink.PageIndex)))
        End If
    End Sub

    Private Sub DeleteInk(ink As InkObject)
        If ink Is Nothing OrElse editorManager Is Nothing Then Return

        ' The page index is read before removal so the correct page is redrawn and the undo
        ' command can refresh it.
        Dim pageIndex = ink.PageIndex

        editorManager.RemoveObject(ink.Id)
        selectedInk = Nothing

        If continuousViewer IsNot Nothing Then
            continuousViewer.ClearSelection()
            continuousViewer.RefreshEditorObjects(pageIndex)
        End If

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DeleteInkCommand(
            editorManager,
            ink,
            CreateInkRefreshAction(pageIndex)))
        End If


        UpdatePropertiesPanel()
    End Sub

    Private Function ShowInkProperties() As Boolean
        Dim titleText As String
        Dim color As Drawing.Color
        Dim width As Single

        ' A selected ink object takes precedence over the current tool defaults; False lets the
        ' caller show properties for some other object.
        If selectedInk IsNot Nothing Then
            titleText = If(selectedInk.IsHighlighter, Localization.Tr("Highlighter"), Localization.Tr("Drawing"))
            color = selectedInk.LineColor
            width = selectedInk.LineWidth
        ElseIf currentEditorTool = EditorTool.Ink Then
            If currentInkIsHighlighter Then
                titleText = Localization.Tr("Highlighter")
                color = currentHighlighterColor
                width = currentHighlighterWidth
            Else
                titleText = Localization.Tr("Pen")
                color = currentPenColor
                width = currentPenWidth
            End If
        Else
            Return False
        End If

        lblPropertiesTitle.Text = titleText
        btnLineColor.BackColor = color
        ' The width is clamped into the control's range, because NumericUpDown throws when given a
        ' value outside Minimum and Maximum.
        nudLineWidth.Value = ClampDecimal(New Decimal(width),
                                          nudLineWidth.Minimum,
                                          nudLineWidth.Maximum)

        lblLineColor.Visible = True
        btnLineColor.Visible = True
        lblLineWidth.Visible = True
        nudLineWidth.Visible = True

        LayoutLineProperties()
        Return True
    End Function

    Private Function HandleInkLineColorClick() As Boolean
        If selectedInk Is Nothing AndAlso currentEditorTool <> EditorTool.Ink Then Return False

        Using dlg As New ColorDialog
            dlg.FullOpen = True

            If selectedInk IsNot Nothing Then
                dlg.Color = selectedInk.LineColor
            ElseIf currentInkIsHighlighter Then
                dlg.Color = currentHighlighterColor
            Else
                dlg.Color = currentPenColor
            End If

            ' Cancel still returns True: the click was meant for ink and counts as handled.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return True

            If selectedInk IsNot Nothing Then
                ' A selected object is changed through an undoable command, while tool defaults
                ' are simply overwritten and affect only later strokes.
                ChangeSelectedInkStyle(dlg.Color, selectedInk.LineWidth)
            ElseIf currentInkIsHighlighter Then
                currentHighlighterColor = dlg.Color
            Else
                currentPenColor = dlg.Color
            End If
        End Using

        ApplyInkPreview()
        UpdatePropertiesPanel()
        Return True
    End Function

    Private Function ApplyInkLineWidth(newWidth As Single) As Boolean
        If selectedInk IsNot Nothing Then
            ChangeSelectedInkStyle(selectedInk.LineColor, newWidth)
            Return True
        End If

        If currentEditorTool = EditorTool.Ink Then
            If currentInkIsHighlighter Then
                currentHighlighterWidth = newWidth
            Else
                currentPenWidth = newWidth
            End If

            ApplyInkPreview()
            Return True
        End If

        Return False

    End Function

    Private Sub ChangeSelectedInkStyle(newColor As Drawing.Color, newWidth As Single)
        Dim ink = selectedInk

        If ink Is Nothing OrElse editorManager Is Nothing Then Return

        ' Colours are compared with ToArgb because Color equality also compares names; a change
        ' below 0.001 in width counts as no change, so no empty undo step is pushed.
        If ink.LineColor.ToArgb() = newColor.ToArgb() AndAlso
           Math.Abs(ink.LineWidth - newWidth) < 0.001F Then
            Return
        End If

        Dim cmd As New EditInkCommand(
            editorManager,
            ink.Id,
            ink.CloneStrokes(),
            ink.LineColor,
            ink.LineWidth,
            ink.CloneStrokes(),  ' geometry not changed
            newColor,
            newWidth,
            If(ink.IsHighlighter, Localization.Tr("Edit highlight"), Localization.Tr("Edit drawing")),
            CreateInkRefreshAction(ink.PageIndex))

        ' Redo applies the new style immediately; the command is then pushed so that Undo can
        ' restore the old colour and width.
        cmd.Redo()

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(cmd)
        End If
    End Sub

    Private Function CreateExportInks() As List(Of PdfExportInk)
        Dim result As New List(Of PdfExportInk)

        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return result

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim ink = TryCast(obj, InkObject)

                ' Ink objects without strokes are left out of the export.
                If ink Is Nothing OrElse ink.Strokes.Count = 0 Then
                    Continue For
                End If

                Dim export As New PdfExportInk With {
                    .ObjectId = ink.Id,
                    .PageIndex = ink.PageIndex,
                    .Strokes = ink.CloneStrokes(),
                    .LineColor = ink.LineColor,
                    .LineWidth = ink.LineWidth,
                    .Opacity = Math.Max(0.0F, Math.Min(1.0F, ink.Opacity / 100.0F))
                    }

                result.Add(export)
            Next
        Next

        Return result
    End Function

#End Region


#Region "Language menu"

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Control texts are translated after the base load so every control created by then is
        ' included.
        Localization.TranslateControlTree(Me)
    End Sub

    Private Function CreateLanguageMenu() As ToolStripMenuItem
        Dim languageMenu As New ToolStripMenuItem("&Language / Taal")
        ' Exactly one entry is checked, matching the language that is currently active.
        Dim english As New ToolStripMenuItem("English") With {.Checked = Not Localization.IsDutch}
        Dim dutch As New ToolStripMenuItem("Nederlands") With {.Checked = Localization.IsDutch}
        AddHandler english.Click, Sub() ChangeLanguage("en")
        AddHandler dutch.Click, Sub() ChangeLanguage("nl")
        languageMenu.DropDownItems.Add(english)
        languageMenu.DropDownItems.Add(dutch)
        Return languageMenu
    End Function

#End Region

End Class
