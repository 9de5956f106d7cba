' Prints the open PDF, opens PDF files into the editor, and converts annotations from other PDF
' programs into editor objects. Printing copies the active PDF without metadata and bakes the
' editor objects into a temporary PDF through the exporter. It then prints that file with a Pdfium
' renderer, using a page list chosen in an options dialog. Opening runs as a fixed sequence:
' secured-open preparation, a file check, viewer unload, state reset, rendering, metadata or
' annotation import, and viewer load. The working-copy path is shared state: GetActivePdfPath
' prefers it over currentFilePath, and SetWorkingPdf and OpenPdfFileCore replace it and delete the
' old copy.
Imports System.Drawing.Printing

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Builds a temporary flattened PDF holding all editor objects, asks for pages and copies, and
    ''' prints it. The Finally block always closes the renderer and deletes both temporary files,
    ''' including on the early Returns inside the Try.
    ''' </summary>
    Private Sub PrintPdf()
        If Not EnsureCanEdit("Printing") Then
            Return
        End If

        If String.IsNullOrWhiteSpace(currentFilePath) Then
            MessageBox.Show(Localization.Tr("Please open a PDF file first."), Localization.Tr("Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return
        End If

        Dim pageCount As Integer = editorManager.Document.Pages.Count
        If pageCount <= 0 Then
            Return
        End If

        ' The continuous viewer's active page wins over currentPageIndex and is clamped to a valid
        ' index. For example, with 5 pages and an active index of 7, sourcePage becomes 4 and the
        ' page number offered as current is 5.
        Dim sourcePage = If(continuousViewer Is Nothing, currentPageIndex, continuousViewer.ActivePageIndex)
        If sourcePage < 0 Then sourcePage = 0
        If sourcePage >= pageCount Then sourcePage = pageCount - 1
        Dim currentPageNumber As Integer = sourcePage + 1

        Dim temporaryExportPath As String = Nothing
        ' A new GUID in "N" format gives each print job its own file name in the session folder,
        ' so repeated prints never collide.
        Dim printPath As String = System.IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_print_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim printRenderer As PdfiumRenderer = Nothing

        Try
            ' The exporter writes to printPath from a metadata-free copy of the working copy, or
            ' of the original file when there is no working copy. The editor objects end up drawn
            ' into the PDF that gets printed.
            temporaryExportPath = CreateMetadataFreePdfCopy(GetActivePdfPath())
            Dim exporter As New ITextPdfExporter() With {
                .Inks = CreateExportInks(),
                .TextMarkups = CreateExportTextMarkups(),
                .Stamps = CreateExportStamps(),
                .Dimensions = CreateExportDimensions(),
                .Measures = CreateExportMeasures()
            }
            exporter.Export(
                temporaryExportPath,
                printPath,
                CreateExportNotes(),
                CreateExportLines(),
                CreateExportFreeArrows(),
                CreateExportRectangles(),
                CreateExportTexts(),
                CreateExportImages()
            )

            printRenderer = New PdfiumRenderer()
            ' Both the preview and the print run read from this renderer, so a failed open aborts
            ' through the outer Catch before any dialog appears.
            If Not printRenderer.Open(printPath) Then
                Throw New InvalidOperationException(Localization.Tr("The temporary print PDF could not be opened."))
            End If

            Using document As New PrintDocument()
                document.DocumentName = System.IO.Path.GetFileName(currentFilePath)
                Dim selectedPrintPages As New List(Of Integer)()
                Dim sequenceIndex As Integer = 0

                ' These three handlers run during document.Print. They get the renderer and page
                ' list through the form fields set just before the system print dialog.
                AddHandler document.BeginPrint, AddressOf PrintRenderedPdfBeginPrint
                AddHandler document.QueryPageSettings, AddressOf PrintRenderedPdfQueryPageSettings
                AddHandler document.PrintPage, AddressOf PrintRenderedPdfPage

                Using options As New PrintOptionsForm(pageCount, currentPageNumber)
                    AddHandler options.PreviewRequested,
                        Sub()
                            ' The preview lambda captures the already opened printRenderer, so
                            ' previews show the same flattened output that would be printed.
                            PrintPdfPreviewForOptions(options, printRenderer, AddressOf PrintRenderedPdfPreviewPage)
                        End Sub

                    If options.ShowDialog(Me) <> DialogResult.OK Then
                        Return
                    End If
                    ' Closing the options form with OK but another action, such as preview, ends
                    ' without printing. The Finally still removes the temporary files.
                    If options.SelectedAction <> PrintOptionsForm.PrintAction.Print Then
                        Return
                    End If

                    Try
                        ' GetSelectedPrintPages may throw on an invalid range. Its message is
                        ' shown as a warning and printing stops.
                        selectedPrintPages = GetSelectedPrintPages(options, pageCount, currentPageNumber)
                    Catch ex As Exception
                        MessageBox.Show(Me, ex.Message, Localization.Tr("Invalid page selection"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End Try

                    If selectedPrintPages.Count = 0 Then
                        MessageBox.Show(Me, Localization.Tr("No pages were selected."), Localization.Tr("Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

                    ' PrinterSettings.Copies is a Short, so the requested count is clamped to
                    ' 1..32767. For example, 0 becomes 1 and 40000 becomes 32767.
                    Dim printCopies As Integer = Math.Max(1, Math.Min(options.Copies, 32767))
                    document.PrinterSettings.Copies = CShort(printCopies)
                    ' Stored on the form so the print event handlers can reach the renderer and
                    ' page list while document.Print is running.
                    printJobRenderer = printRenderer
                    printJobPages = selectedPrintPages

                    Using printDialogBox As New PrintDialog()
                        printDialogBox.Document = document
                        ' The page range is already fixed by the options form, so the system
                        ' dialog's page-range and selection choices are turned off.
                        printDialogBox.AllowSomePages = False
                        printDialogBox.AllowSelection = False
                        printDialogBox.UseEXDialog = True

                        If printDialogBox.ShowDialog(Me) <> DialogResult.OK Then
                            Return
                        End If

                        ' The standard dialog can normalize PrinterSettings.Copies. Keep the
                        ' app-owned count so the printout matches the chosen options.
                        document.PrinterSettings.Copies = CShort(printCopies)
                        document.Print()
                    End Using
                End Using
            End Using

        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("Printing failed:") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Print"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The renderer is closed before the temporary file is deleted, because the open
            ' renderer may still hold printPath.
            If printRenderer IsNot Nothing Then
                Try
                    printRenderer.Close()
                Catch
                End Try
            End If

            If System.IO.File.Exists(printPath) Then
                Try
                    System.IO.File.Delete(printPath)
                Catch
                End Try
            End If
            If Not String.IsNullOrWhiteSpace(temporaryExportPath) AndAlso System.IO.File.Exists(temporaryExportPath) Then
                Try
                    System.IO.File.Delete(temporaryExportPath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Walks every page in document order and exports each NoteObject with its geometry, text and
    ''' colours. When FindArrowForNote returns an arrow, its end point becomes the note's target and
    ''' its line and head style are copied. Without an arrow, those export fields keep their
    ''' defaults.
    ''' </summary>
    Private Function CreateExportNotes() As List(Of PdfExportNote)
        Dim notes As New List(Of PdfExportNote)()
        If editorManager Is Nothing Then Return notes

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim noteItem = TryCast(obj, NoteObject)
                If noteItem Is Nothing Then Continue For

                Dim arrow = editorManager.FindArrowForNote(noteItem)
                Dim export As New PdfExportNote() With {
                    .ObjectId = noteItem.Id,
                    .PageIndex = noteItem.PageIndex,
                    .PdfX = noteItem.X,
                    .PdfY = noteItem.Y,
                    .PdfWidth = noteItem.Width,
                    .PdfHeight = noteItem.Height,
                    .AutoSizeToText = noteItem.AutoSizeToText,
                    .Title = noteItem.Title,
                    .Text = noteItem.Text,
                    .FontSize = noteItem.FontSize,
                    .BackgroundColor = noteItem.BackgroundColor,
                    .ForeColor = noteItem.ForeColor,
                    .BorderColor = noteItem.BorderColor,
                    .Rotation = noteItem.Rotation,
                    .Padding = noteItem.Padding
                }

                If arrow IsNot Nothing Then
                    export.TargetPdfX = arrow.EndX
                    export.TargetPdfY = arrow.EndY
                    export.ArrowLineWidth = arrow.LineWidth
                    export.ArrowHeadLength = arrow.HeadLength
                    export.ArrowHeadWidth = arrow.HeadWidth
                    export.ArrowHeadStyle = arrow.HeadStyle
                    export.ArrowColor = arrow.LineColor
                End If

                notes.Add(export)
            Next
        Next

        Return notes
    End Function


    ''' <summary>
    ''' Collects every LineObject across all pages, in page and then object order, as plain
    ''' start/end coordinates with width and colour.
    ''' </summary>
    Private Function CreateExportLines() As List(Of PdfExportLine)
        Dim lines As New List(Of PdfExportLine)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return lines

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim lineItem = TryCast(obj, LineObject)
                If lineItem Is Nothing Then Continue For

                lines.Add(New PdfExportLine() With {
                    .ObjectId = lineItem.Id,
                    .PageIndex = lineItem.PageIndex,
                    .StartX = lineItem.StartX,
                    .StartY = lineItem.StartY,
                    .EndX = lineItem.EndX,
                    .EndY = lineItem.EndY,
                    .LineWidth = lineItem.LineWidth,
                    .LineColor = lineItem.LineColor
                })
            Next
        Next

        Return lines
    End Function

    ''' <summary>
    ''' Same page-by-page walk for free arrows, also carrying both head styles and whether a start
    ''' head is drawn.
    ''' </summary>
    Private Function CreateExportFreeArrows() As List(Of PdfExportFreeArrow)
        Dim arrows As New List(Of PdfExportFreeArrow)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return arrows

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim arrowItem = TryCast(obj, FreeArrowObject)
                If arrowItem Is Nothing Then Continue For

                arrows.Add(New PdfExportFreeArrow() With {
                    .ObjectId = arrowItem.Id,
                    .PageIndex = arrowItem.PageIndex,
                    .StartX = arrowItem.StartX,
                    .StartY = arrowItem.StartY,
                    .EndX = arrowItem.EndX,
                    .EndY = arrowItem.EndY,
                    .LineWidth = arrowItem.LineWidth,
                    .HeadLength = arrowItem.HeadLength,
                    .HeadWidth = arrowItem.HeadWidth,
                    .HeadStyle = arrowItem.HeadStyle,
                    .HasStartHead = arrowItem.HasStartHead,
                    .StartHeadStyle = arrowItem.StartHeadStyle,
                    .LineColor = arrowItem.LineColor
                })
            Next
        Next

        Return arrows
    End Function

    ''' <summary>
    ''' Rectangles and ellipses share one export type, told apart by IsEllipse.
    ''' </summary>
    Private Function CreateExportRectangles() As List(Of PdfExportRectangle)
        Dim rectangles As New List(Of PdfExportRectangle)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return rectangles

        For Each page In editorManager.Document.Pages
            For Each obj In page.Objects
                Dim rectangleItem = TryCast(obj, RectangleObject)
                If rectangleItem Is Nothing Then Continue For

                ' FillOpacity is held as a percentage and exported as a fraction clamped to 0..1.
                ' For example, 75 gives 0.75, 150 gives 1.0 and -10 gives 0.
                rectangles.Add(New PdfExportRectangle() With {
                    .ObjectId = rectangleItem.Id,
                    .PageIndex = rectangleItem.PageIndex,
                    .X = rectangleItem.X,
                    .Y = rectangleItem.Y,
                    .Width = rectangleItem.Width,
                    .Height = rectangleItem.Height,
                    .LineColor = rectangleItem.LineColor,
                    .LineWidth = rectangleItem.LineWidth,
                    .FillEnabled = rectangleItem.FillEnabled,
                    .FillColor = rectangleItem.FillColor,
                    .IsEllipse = rectangleItem.IsEllipse,
                    .FillOpacity = Math.Max(0.0F, Math.Min(1.0F, rectangleItem.FillOpacity / 100.0F))
                })
            Next
        Next

        Return rectangles
    End Function

    ''' <summary>
    ''' The working copy is used only while its file still exists on disk. Otherwise reading falls
    ''' back to the file the user opened.
    ''' </summary>
    Private Function GetActivePdfPath() As String
        If Not String.IsNullOrWhiteSpace(workingPdfPath) AndAlso System.IO.File.Exists(workingPdfPath) Then
            Return workingPdfPath
        End If

        Return currentFilePath
    End Function

    ''' <summary>
    ''' Takes ownership of newPdfPath by moving it to a fresh unique name in the session folder, so
    ''' the caller's path no longer exists afterwards. A missing or blank path throws
    ''' FileNotFoundException before any state changes.
    ''' </summary>
    Private Sub SetWorkingPdf(ByVal newPdfPath As String)
        If String.IsNullOrWhiteSpace(newPdfPath) OrElse Not System.IO.File.Exists(newPdfPath) Then
            Throw New System.IO.FileNotFoundException(Localization.Tr("The temporary working file could not be found."), newPdfPath)
        End If

        Dim previousPath As String = workingPdfPath
        Dim targetPath As String = System.IO.Path.Combine(
            QuataviaTemp.SessionFolder,
            "quatavia_work_" & Guid.NewGuid().ToString("N") & ".pdf")
        ' The move happens before the old working copy is deleted. If the move fails,
        ' workingPdfPath still points at the previous file, which stays intact.
        System.IO.File.Move(newPdfPath, targetPath)
        workingPdfPath = targetPath

        ' Deleting the previous copy is best effort. A failure leaves the file behind but does not
        ' undo the switch.
        If Not String.IsNullOrWhiteSpace(previousPath) AndAlso System.IO.File.Exists(previousPath) Then
            Try
                System.IO.File.Delete(previousPath)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the window title and, as a side effect, removes recovery data once nothing is
    ''' unsaved.
    ''' </summary>
    Private Sub UpdateFormTitle()
        ' Recovery mag alleen bestaan zolang er nog onbewaard werk is.
        If Not HasUnsavedWork() Then
            DeleteRecovery()
        End If

        Dim titelnaam As String = ""
        If Not String.IsNullOrWhiteSpace(currentFilePath) Then
            titelnaam = System.IO.Path.GetFileName(currentFilePath)
        End If

        ' With no open file, the title is only the application name plus the licence suffix.
        If String.IsNullOrWhiteSpace(titelnaam) Then
            Me.Text = "Mesurio PDF" & LicenseManager.TitleSuffix()
            Return
        End If

        titelnaam &= GetSecurityTitleSuffix()

        ' The document counts as dirty when a structural change was made or the undo history
        ' reports a modification. Either one adds the " * " marker after the file name.
        Dim isDocumentDirty As Boolean = structuralDocumentModified
        If undoRedoManager IsNot Nothing Then
            isDocumentDirty = isDocumentDirty OrElse undoRedoManager.IsModified
        End If

        If isDocumentDirty Then
            Me.Text = titelnaam & " * - Mesurio PDF" & LicenseManager.TitleSuffix()
        Else
            Me.Text = titelnaam & " - Mesurio PDF" & LicenseManager.TitleSuffix()
        End If
    End Sub

    ''' <summary>
    ''' Asks about unsaved changes first, so cancelling at that point does not even show the file
    ''' dialog.
    ''' </summary>
    Private Sub OpenPdfDocument()
        If Not ConfirmDiscardOrSaveChanges() Then
            Return
        End If

        ' Alleen de keuze opvragen. Laden, fouten afhandelen en UI-reset doet
        ' OpenPdfFileCore.
        Dim filePath As String = ""
        ' The dialog is disposed before OpenPdfFileCore runs, so it is no longer open during a
        ' long load.
        Using fileDialog As New OpenFileDialog()
            fileDialog.Filter = Localization.Tr("PDF Files (*.pdf)|*.pdf")

            If fileDialog.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            filePath = fileDialog.FileName
        End Using

        OpenPdfFileCore(filePath)
    End Sub


    ''' <summary>
    ''' Opens a path given by the caller directly, with the same unsaved-changes confirmation as the
    ''' dialog route.
    ''' </summary>
    Private Sub OpenPdfFile(ByVal filePath As String)
        If Not ConfirmDiscardOrSaveChanges() Then Return
        OpenPdfFileCore(filePath)
    End Sub

    ''' <summary>
    ''' Replaces the loaded document with filePath. Each failure path shows its own message and
    ''' returns before UpdateStartScreen runs.
    ''' </summary>
    Private Sub OpenPdfFileCore(ByVal filePath As String)
        selectedNote = Nothing
        ' Open a separate working copy for secured files. The original encrypted
        ' file remains untouched.
        Dim openSecurity As PdfSecurityState = Nothing
        Dim workingCopy As String = ""
        ' PrepareSecuredOpen returns the security state and, for secured files, a working-copy
        ' path. The copy path stays empty when no copy is made, and a False result cancels the
        ' open without touching the current document.
        If Not PrepareSecuredOpen(filePath, openSecurity, workingCopy) Then
            Return
        End If

        ' Het laden van een groot bestand kan lang duren; toon daarom een
        ' voortgangsindicator.
        Dim busy As New BusyIndicator(Me,
            Localization.Pick("Opening", "Bezig met openen"),
            System.IO.Path.GetFileName(filePath) & "  (" & DescribeFileSize(filePath) & ")",
            500)
        Try
        busy.SetStep(Localization.Pick("Checking the file", "Bestand controleren"))

        ' Ga eerst na of het bestand te openen is. Dan krijgt de gebruiker een
        ' duidelijke melding in plaats van enkel een generieke foutmelding. Dit
        ' gebeurt op de werkkopie als die er is, anders op het oorspronkelijke
        ' bestand.
        Dim openMessage As String = ""
        ' A non-empty problem text means the file cannot be opened. openMessage can carry an
        ' informational note that is shown only after a successful load.
        Dim problem As String = PdfFileCheck.GetOpenProblem(
            If(workingCopy <> "", workingCopy, filePath), openMessage)
        If problem <> "" Then
            ' Ruim eventuele werkkopie op voor we de gebruiker een fout tonen,
            ' anders blijft er stilletjes een kopie achter in de tijdelijke map.
            If workingCopy <> "" Then
                Try : System.IO.File.Delete(workingCopy) : Catch : End Try
            End If
            busy.Close()
            MessageBox.Show(Me, problem, Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' From here on the previous document is torn down, so later failures leave the editor
        ' without the old file.
        Try
            ' The compare window refers to the document being replaced.
            If textCompareWindow IsNot Nothing AndAlso Not textCompareWindow.IsDisposed Then textCompareWindow.Close()
            ' The viewer engine is unloaded before the old working copy is deleted, so the
            ' renderer is no longer using it.
            UnloadViewerEngine()

            ' Oude werkkopie verwijderen
            If Not String.IsNullOrWhiteSpace(workingPdfPath) AndAlso System.IO.File.Exists(workingPdfPath) Then
                Try
                    System.IO.File.Delete(workingPdfPath)
                Catch
                End Try
            End If
            ' For an unsecured file workingCopy is empty, so GetActivePdfPath falls back to
            ' currentFilePath.
            workingPdfPath = workingCopy

            ResetFormFields()
            ' The tool goes back to Select before the new file's restrictions apply, so opening
            ' a read-only PDF does not ask for its permissions password.
            documentSecurity = Nothing
            SetEditorTool(EditorTool.Select, False)
            documentSecurity = openSecurity
            UpdateSecurityUi()
            ' For secured files, the security message replaces any note from the file check.
            If openSecurity IsNot Nothing Then openMessage = GetSecurityOpenMessage()
            structuralDocumentModified = False
            currentFilePath = filePath
            currentPageIndex = 0
            untitledDocument = openingUntitled

            If pdfRenderer Is Nothing Then
                pdfRenderer = New PdfiumRenderer()
            End If

            busy.SetStep(Localization.Pick("Reading the PDF", "PDF inlezen"))
            ' Opens whichever file GetActivePdfPath picks, so a secured file is rendered from its
            ' working copy.
            If Not pdfRenderer.Open(GetActivePdfPath()) Then
                busy.Close()
                ' Geef de concrete oorzaak weer in plaats van enkel "corrupt".
                Dim lastPdfiumError As Long = 0
                Dim pdfiumOpener As PdfiumRenderer = TryCast(pdfRenderer, PdfiumRenderer)
                ' The renderer's last error code is turned into a specific message. Afterwards the
                ' path and security state are cleared, so the title shows no file.
                If pdfiumOpener IsNot Nothing Then lastPdfiumError = pdfiumOpener.LastErrorCode
                MessageBox.Show(Me, PdfFileCheck.DescribePdfiumError(lastPdfiumError) &
                    Environment.NewLine & Environment.NewLine & IO.Path.GetFileName(currentFilePath), Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                currentFilePath = ""
                documentSecurity = Nothing
                UpdateSecurityUi()
                UpdateFormTitle()
                Return
            End If

            editorManager.NewDocument(currentFilePath, pdfRenderer)

            busy.SetStep(Localization.Pick("Loading Mesurio PDF objects", "Mesurio PDF-objecten laden"))
            ' LoadFromPdf reports whether the PDF carried the editor's own object metadata.
            ' Comments are loaded in either case.
            Dim loadedMetadata As Boolean = metadataStore.LoadFromPdf(GetActivePdfPath(), editorManager)
            busy.SetStep(Localization.Pick("Loading comments", "Opmerkingen laden"))
            LoadDocumentComments(GetActivePdfPath())
            If Not loadedMetadata Then
                ' Een PDF zonder Mesurio PDF-metadata kan opmerkingen uit andere
                ' programma's bevatten. Neem die over in de editor.
                busy.SetStep(Localization.Pick("Taking over comments from other PDF programs", "Opmerkingen uit andere PDF-programma's overnemen"))
                ' Runs only without that metadata, so annotations are never imported twice into a
                ' file the editor already saved.
                ConvertSupportedPdfObjects(GetActivePdfPath())
            End If

            If continuousViewer IsNot Nothing Then
                busy.SetStep(Localization.Pick("Building the pages", "Pagina's opbouwen"))
                continuousViewer.ClearDocument()
                continuousViewer.ZoomFactor = GetFitPageZoomFactor()
                ' The zoom factor is set before the document is loaded, so the pages are built
                ' once at fit-page size. Undo history is cleared only in this branch, when a
                ' viewer exists.
                continuousViewer.LoadDocument(pdfRenderer, editorManager)
                UpdateZoomDisplay()

                If undoRedoManager IsNot Nothing Then
                    undoRedoManager.Clear()
                End If
            End If

            ' The dirty flags are reset after loading and importing, so objects added by
            ' ConvertSupportedPdfObjects do not mark a freshly opened file as modified.
            structuralDocumentModified = False
            If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then
                editorManager.Document.IsModified = False
            End If

            AddRecentFile(currentFilePath)

            busy.Close()
            ' Toon een eventuele melding over het geopende bestand.
            If openMessage <> "" Then
                MessageBox.Show(Me, openMessage, Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            busy.Close()
            ' A load exception is reported, but the code then falls through to UpdateFormTitle and
            ' UpdateStartScreen, unlike the early-return paths.
            MessageBox.Show(Localization.Tr("Error opening PDF:") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Finally
            ' busy.Close also runs here on every exit from the block, after the explicit closes on
            ' the paths above.
            busy.Close()
        End Try

        UpdateFormTitle()
        UpdateStartScreen()
    End Sub

    ''' <summary> Bestandsgrootte voor de indicator, mensenleesbaar.</summary>
    Private Shared Function DescribeFileSize(ByVal filePath As String) As String
        ' Values of at least 1 MiB are shown in MB with one decimal; smaller ones in whole kB,
        ' with a minimum of 1. For example, 1,572,864 bytes gives "1.5 MB" and 500 bytes gives "1
        ' kB". Any error reading the file gives "?".
        Try
            Dim bytes As Long = New IO.FileInfo(filePath).Length
            If bytes >= 1024L * 1024L Then
                Return (bytes / (1024.0 * 1024.0)).ToString("0.0") & " MB"
            End If
            Return Math.Max(1L, bytes \ 1024L).ToString() & " kB"
        Catch
            Return "?"
        End Try
    End Function

    ''' <summary>
    ''' Imports shapes and comments written by other PDF programs as editor objects. It also swaps
    ''' in a copy of the PDF with those annotations removed, so each one is not shown twice. Returns
    ''' False, leaving the file untouched, when the path is missing or nothing was found.
    ''' </summary>
    Private Function ConvertSupportedPdfObjects(ByVal sourcePdfPath As String) As Boolean
        If String.IsNullOrWhiteSpace(sourcePdfPath) OrElse Not System.IO.File.Exists(sourcePdfPath) Then
            Return False
        End If

        Dim importer As New PdfAnnotationImporter()
        Dim rectangles As List(Of RectangleObject) = importer.ImportRectangles(sourcePdfPath)
        Dim lines As List(Of LineObject) = importer.ImportLines(sourcePdfPath)
        Dim inks As List(Of InkObject) = importer.ImportInks(sourcePdfPath)
        Dim freeArrows As List(Of FreeArrowObject) = importer.ImportFreeArrows(sourcePdfPath)
        Dim texts As List(Of TextObject) = importer.ImportTexts(sourcePdfPath)
        Dim notes As List(Of ImportedNote) = importer.ImportNotes(sourcePdfPath)
        Dim images As List(Of ImageObject) = importer.ImportImages(sourcePdfPath)
        ' Opmerkingen uit andere PDF-programma's: sticky notes, tekstmarkeringen,
        ' stempels, afmetingen en metingen.
        Dim commentMap As Dictionary(Of String, PdfAnnotationComment) = Nothing
        ' A failure while reading comments is swallowed. The CreateImported helpers then receive
        ' Nothing instead of a map.
        Try
            commentMap = PdfCommentReader.ReadComments(sourcePdfPath)
        Catch
            commentMap = Nothing
        End Try
        Dim stickies As List(Of StickyNoteObject) = CreateImportedStickies(commentMap)

        Dim markups As List(Of TextMarkupObject) = CreateImportedMarkups(commentMap)

        Dim stamps As List(Of StampObject) = CreateImportedStamps(commentMap)

        Dim dims As List(Of DimensionObject) = CreateImportedDimensions(commentMap)

        Dim msrs As List(Of MeasureObject) = CreateImportedMeasures(commentMap)

        ' When every list is empty, no clean copy is written and the current PDF stays in place.
        If stickies.Count = 0 AndAlso markups.Count = 0 AndAlso stamps.Count = 0 AndAlso dims.Count = 0 AndAlso
           msrs.Count = 0 AndAlso rectangles.Count = 0 AndAlso inks.Count = 0 AndAlso lines.Count = 0 AndAlso
           freeArrows.Count = 0 AndAlso texts.Count = 0 AndAlso notes.Count = 0 AndAlso images.Count = 0 Then
            Return False
        End If

        ' Captures the comment data attached to the imported shapes, then marks which source
        ' annotations the importer must leave out of the clean copy. Stickies are marked only when
        ' any were found; markups are always marked.
        CaptureImportedComments(importer, commentMap, rectangles, lines, inks, freeArrows, texts, notes)
        If stickies.Count > 0 Then
            MarkImportedStickiesForRemoval(importer, commentMap)
        End If
        MarkImportedMarkupsForRemoval(importer)

        Dim cleanPdfPath As String = System.IO.Path.Combine(
            QuataviaTemp.SessionFolder,
            "quatavia_import_" & Guid.NewGuid().ToString("N") & ".pdf")

        Try
            ' The clean copy is written before any objects are added, and it replaces the current
            ' PDF with 0 as the second argument.
            importer.CreatePdfWithoutImportedAnnotations(sourcePdfPath, cleanPdfPath)
            ReplaceCurrentPdfAfterPageChange(cleanPdfPath, 0)
            ' Clearing the path keeps the Finally block from deleting a file that has been handed
            ' to ReplaceCurrentPdfAfterPageChange. If any step before this fails, Finally removes
            ' the leftover file.
            cleanPdfPath = String.Empty

            For Each rectangleItem In rectangles
                editorManager.AddObject(rectangleItem)
            Next

            For Each line In lines
                editorManager.AddObject(line)
            Next

            For Each ink In inks
                editorManager.AddObject(ink)
            Next

            For Each arrow In freeArrows
                editorManager.AddObject(arrow)
            Next

            For Each textItem In texts
                editorManager.AddObject(textItem)
            Next

            ' Each imported note goes in together with its arrow, so FindArrowForNote can link
            ' them later, for example during printing.
            For Each impNote In notes
                ' Notitie met pijl wordt in zijn geheel opgenomen.
                editorManager.AddNoteWithArrow(impNote.Note, impNote.Arrow)
            Next

            For Each imageItem In images
                editorManager.AddObject(imageItem)
            Next

            For Each sn In stickies
                editorManager.AddObject(sn)
            Next
            For Each mk In markups
                editorManager.AddObject(mk)
            Next
            For Each st In stamps
                editorManager.AddObject(st)
            Next
            For Each dm In dims
                editorManager.AddObject(dm)
            Next
            For Each msr In msrs
                editorManager.AddObject(msr)
            Next

            Return True
        Finally
            If Not String.IsNullOrWhiteSpace(cleanPdfPath) AndAlso System.IO.File.Exists(cleanPdfPath) Then
                Try
                    System.IO.File.Delete(cleanPdfPath)
                Catch
                End Try
            End If
        End Try
    End Function

End Class
