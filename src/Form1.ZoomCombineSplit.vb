' Partial Form1 code for the main menu state, stepped and fitted zoom, deleting the selected
' annotation, the help and about dialogs, and combining or splitting PDF files. Menu items built
' by CreateMenuItem run their action between BeginUserAction and EndUserAction. Items that need a
' document are gathered in documentMenuItems, so UpdateMainMenuState can enable them together
' whenever a menu drops down. Zoom is handled as a percentage of BASE_ZOOM, moved along the fixed
' ZoomSteps table and turned into continuousViewer.ZoomFactor; each direct zoom change first stops
' the zoom animation timer. Combine and split both pass through WritePdfFromParts, which copies
' chosen pages of source files into one new PDF with iTextSharp and returns how many pages it
' wrote.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

#Region "Classes"

    ' Menubalk: items die een open document vereisen staan in documentMenuItems.
    Private mnuMain As MenuStrip
    ''' <summary>
    ''' These four items are kept as fields because their enabled state depends on more than an open
    ''' document: undo and redo history, the current selection, and whether an image is selected.
    ''' UpdateMainMenuState sets them.
    ''' </summary>
    Private mnuUndo As ToolStripMenuItem
    Private mnuRedo As ToolStripMenuItem
    Private mnuDelete As ToolStripMenuItem
    Private mnuRotateImage As ToolStripMenuItem

#End Region

#Region "Variables"

    ' Variables voor de weergave (zoom, animatie etc.)
    Private Const ZOOM_MAX_PERCENT As Integer = 6400
    ''' <summary>
    ''' Tick interval of the zoom animation timer created in StartZoomAnimation. The first step runs
    ''' at once and later steps follow every 15 ms until the tick handler stops the timer.
    ''' </summary>
    Private Const ZOOM_ANIMATION_INTERVAL_MS As Integer = 15

    ' Class variable for continuous viewer (single instance)

    ' Variables voor de (PDF) documenten

#End Region

#Region "Menubalk"

    ' ----------------------------------------------------------------------------------
    '  Menu-item bouwen. De Click wordt hieronder expliciet geregistreerd; items die een
    '  open document vereisen worden in documentMenuItems bijgehouden.
    ' ----------------------------------------------------------------------------------

    Private Function CreateMenuItem(text As String, shortcutDisplay As String,
                                    action As Action, Optional requiresDocument As Boolean = False) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(text)
        ' ShortcutKeyDisplayString only sets the text shown next to the item. It binds no key by
        ' itself.
        If Not String.IsNullOrEmpty(shortcutDisplay) Then
            item.ShortcutKeyDisplayString = shortcutDisplay
            item.ShowShortcutKeys = True
        End If
        ' BeginUserAction can refuse, and then the action is skipped. The Finally makes sure
        ' EndUserAction runs even when the action throws, so each successful Begin is paired with
        ' exactly one End.
        AddHandler item.Click, Sub()
                                   If Not BeginUserAction() Then Return
                                   Try
                                       action.Invoke()
                                   Finally
                                       EndUserAction()
                                   End Try
                               End Sub
        ' requiresDocument items are only collected here. They are greyed out or enabled later as
        ' a group in UpdateMainMenuState.
        If requiresDocument Then documentMenuItems.Add(item)
        Return item
    End Function

    Private Sub MainMenu_DropDownOpening(sender As Object, e As EventArgs)
        ' Menu state is worked out when a dropdown opens rather than on every change, so enabled
        ' states and translated texts are current whenever the user looks at them.
        UpdateMainMenuState()
    End Sub

    Private Function IsDocumentOpen() As Boolean
        ' A renderer that exists but reports IsOpen False counts as no document.
        Return (pdfRenderer IsNot Nothing AndAlso pdfRenderer.IsOpen)
    End Function

    Private Function HasSelectedObject() As Boolean
        ' This checks the same twelve kinds of selection that DeleteSelectedObject can delete, so
        ' Delete is only enabled when that method has something to remove.
        Return selectedNote IsNot Nothing OrElse selectedLine IsNot Nothing OrElse
               selectedFreeArrow IsNot Nothing OrElse selectedRectangle IsNot Nothing OrElse
               selectedText IsNot Nothing OrElse selectedImage IsNot Nothing OrElse
               selectedInk IsNot Nothing OrElse GetSelectedDimension() IsNot Nothing OrElse
               GetSelectedMeasure() IsNot Nothing OrElse
               GetSelectedSticky() IsNot Nothing OrElse GetSelectedStamp() IsNot Nothing OrElse GetSelectedMarkup() IsNot Nothing
    End Function

    ' Zet de enabled-status van de menu-items: document-afhankelijke items grijs wanneer er
    ' geen document open is, en Undo/Redo grijs wanneer er niets te (her)doen is.
    Private Sub UpdateMainMenuState()

        ' Before the menu has been built there are no items to update.
        If mnuMain Is Nothing Then
            Return
        End If

        Dim documentOpen As Boolean = IsDocumentOpen()
        For Each item As ToolStripMenuItem In documentMenuItems
            item.Enabled = documentOpen
        Next

        ' With no undo manager, both commands count as unavailable.
        Dim canUndo As Boolean = (undoRedoManager IsNot Nothing AndAlso undoRedoManager.CanUndo)
        Dim canRedo As Boolean = (undoRedoManager IsNot Nothing AndAlso undoRedoManager.CanRedo)

        mnuUndo.Enabled = canUndo
        mnuRedo.Enabled = canRedo

        ' Item-tekst bijwerken bij taalwissel (mnemonics blijven)
        mnuUndo.Text = Tr("&Undo")
        ' Texts are translated again on every open, so a language switch shows up the next time a
        ' menu drops down.
        mnuRedo.Text = Tr("&Redo")

        mnuDelete.Enabled = HasSelectedObject()
        mnuRotateImage.Enabled = (selectedImage IsNot Nothing)

    End Sub

#End Region

#Region "Zoomfunies"

    ' ----------------------------------------------------------------------------------
    '  Base-schaal en discrete zoomniveaus (10%-stappen tot 200%, 25%-stappen tot 500%,
    '  daarna grotere stappen tot 6400%).
    ' ----------------------------------------------------------------------------------

    ' Schaal bij 100%: pixels per PDF-punt (minimaal 96 DPI). Alle percentages zijn relatief
    ' ten opzichte van deze waarde.
    Private ReadOnly Property BASE_ZOOM As Single
        Get
            ' Each read creates and disposes a Graphics object to get the current horizontal DPI.
            ' Screens below 96 DPI are treated as 96. At 96 DPI the result is 96/72 ≈ 1.333 pixels
            ' per point; at 144 DPI it is 2.0.
            Using g = CreateGraphics()
                Return Math.Max(96, g.DpiX) / 72
            End Using
        End Get
    End Property

    ' ----------------------------------------------------------------------------------
    '  Zoomlogica - alle stappen (10%-stappen tot 200%, daarna 25%, daarna grotere stappen)
    ' ----------------------------------------------------------------------------------

    Private Shared ReadOnly ZoomSteps As Integer() = BuildZoomSteps()
    ''' <summary>
    ''' The table holds 47 ascending values: 20 steps of 10 from 10 to 200, 12 steps of 25 from 225
    ''' to 500, and 15 larger steps ending at ZOOM_MAX_PERCENT. StepZoomPercent depends on this
    ''' ascending order.
    ''' </summary>
    Private Shared Function BuildZoomSteps() As Integer()
        Dim l As New List(Of Integer)()
        For i As Integer = 10 To 200 Step 10
            l.Add(i)
        Next
        For i As Integer = 225 To 500 Step 25
            l.Add(i)
        Next
        l.AddRange({600, 700, 800, 1000, 1200, 1400, 1600, 2000, 2400, 2800, 3200, 4000, 4800, 5600, ZOOM_MAX_PERCENT})
        Return l.ToArray()
    End Function

    Private Function StepZoomPercent(current As Integer, stepCount As Integer) As Integer
        Dim result As Integer = current
        ' Zooming in moves to the first table value strictly greater than the current one, so an
        ' off-table value snaps to the grid. For example, 105 goes to 110 and 500 goes to 600.
        ' From 6400 or above, no value is greater and the result stays 6400.
        If stepCount > 0 Then
            For i As Integer = 1 To stepCount
                Dim nextZoom As Integer = ZOOM_MAX_PERCENT
                For Each zoomLevel As Integer In ZoomSteps
                    If zoomLevel > result Then
                        nextZoom = zoomLevel
                        Exit For
                    End If
                Next
                result = nextZoom
            Next
        ElseIf stepCount < 0 Then
            ' Zooming out moves to the last table value strictly below the current one. For
            ' example, 105 goes to 100 and 600 goes to 500. At 10 or below it stays at 10.
            For i As Integer = 1 To -stepCount
                Dim previousZoom As Integer = 10
                For n As Integer = ZoomSteps.Length - 1 To 0 Step -1
                    If ZoomSteps(n) < result Then
                        previousZoom = ZoomSteps(n)
                        Exit For
                    End If
                Next
                result = previousZoom
            Next
        End If
        ' The final clamp also covers a stepCount of zero, where the current value is returned
        ' unchanged but kept within 10 to 6400.
        Return ClampZoomPercent(result)
    End Function

    Private Function GetZoomPercent() As Integer
        If continuousViewer Is Nothing Then Return 100
        ' This reverses ZoomPercentToFactor. CInt rounds to the nearest integer, with halves going
        ' to even. At 96 DPI a ZoomFactor of 2.0 gives 2.0 / 1.333 * 100 = 150.
        Return CInt(continuousViewer.ZoomFactor / BASE_ZOOM * 100.0R)
    End Function

    Private Function ClampZoomPercent(percent As Integer) As Integer
        ' Both zoom paths keep the same range of 10% to ZOOM_MAX_PERCENT. GetFitPageZoomFactor
        ' applies the same limits in factor units.
        Return Math.Max(10, Math.Min(ZOOM_MAX_PERCENT, percent))
    End Function

    Private Function ZoomPercentToFactor(percent As Integer) As Single
        ' Example: 150% at 96 DPI gives 1.5 * 1.333 = 2.0 pixels per PDF point.
        Return CSng(percent / 100.0R * BASE_ZOOM)
    End Function

    Private Sub SetZoomPercent(percent As Integer)
        If continuousViewer Is Nothing Then Return
        ' The animation timer is stopped before the factor is set directly, so an animation
        ' already under way cannot keep changing the zoom set here.
        zoomAnimationTimer?.Stop()
        continuousViewer.ZoomFactor = ZoomPercentToFactor(ClampZoomPercent(percent))
        UpdateZoomDisplay()
    End Sub

    ' ----------------------------------------------------------------------------------
    '  Zoomfuncties 
    ' ----------------------------------------------------------------------------------

    Private Function GetFitPageZoomFactor() As Single
        ' With no viewer or no open, non-empty document, fitting falls back to the 100% factor.
        If continuousViewer Is Nothing OrElse pdfRenderer Is Nothing OrElse
           Not pdfRenderer.IsOpen OrElse pdfRenderer.PageCount = 0 Then
            Return BASE_ZOOM
        End If

        ' currentPageIndex is clamped into 0 to PageCount - 1, so the page size is always read
        ' from an existing page.
        Dim pageIndex As Integer =
            Math.Max(0, Math.Min(currentPageIndex, pdfRenderer.PageCount - 1))
        Dim fitZoom As Single =
            continuousViewer.CalculateFitPageZoom(pdfRenderer.GetPageSize(pageIndex))
        ' The fitted factor is limited to the same 10% to 6400% range that percentage zoom uses.
        Return Math.Max(ZoomPercentToFactor(10), Math.Min(ZoomPercentToFactor(ZOOM_MAX_PERCENT), fitZoom))
    End Function

    Private Sub FitPageView()
        If continuousViewer Is Nothing Then Return
        ' The page is read before the zoom is applied and then scrolled to, so the view stays on
        ' the page that was current when fitting began.
        Dim pageIndex As Integer = currentPageIndex

        zoomAnimationTimer?.Stop()
        continuousViewer.ZoomFactor = GetFitPageZoomFactor()
        continuousViewer.ScrollToPage(pageIndex)
        UpdateZoomDisplay()
    End Sub

    Private Sub ZoomInView()
        ' One zoom step in from the current percentage. The percentage is recomputed from the
        ' viewer's factor, so an off-grid zoom snaps to the next table value.
        SetZoomPercent(StepZoomPercent(GetZoomPercent(), 1))
    End Sub

    Private Sub ZoomOutView()
        SetZoomPercent(StepZoomPercent(GetZoomPercent(), -1))
    End Sub

    Private Sub ClearSelectionAndTool()
        ' Switches back to the select tool and drops the selection fields, then restores the
        ' default line properties and cancels any interaction under way in the viewer.
        SetEditorTool(EditorTool.Select, True)
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        selectedImage = Nothing
        selectedInk = Nothing
        ShowDefaultLineProperties()
        If continuousViewer IsNot Nothing Then continuousViewer.CancelCurrentInteraction()
    End Sub

    Private Function DeleteSelectedObject() As Boolean
        ' The order of this chain sets priority. Only the first selected object found is deleted,
        ' so one call removes at most one object. False means nothing was selected or none of the
        ' Try helpers deleted anything.
        If selectedInk IsNot Nothing Then
            DeleteInk(selectedInk)
            Return True
        ElseIf selectedNote IsNot Nothing Then
            DeleteNote(selectedNote)
            Return True
        ElseIf selectedLine IsNot Nothing Then
            DeleteLine(selectedLine)
            Return True
        ElseIf selectedFreeArrow IsNot Nothing Then
            DeleteFreeArrow(selectedFreeArrow)
            Return True
        ElseIf selectedRectangle IsNot Nothing Then
            DeleteRectangle(selectedRectangle)
            Return True
        ElseIf selectedText IsNot Nothing Then
            DeleteText(selectedText)
            Return True
        ElseIf selectedImage IsNot Nothing Then
            DeleteImage(selectedImage)
            Return True
        ElseIf TryDeleteSelectedSticky() Then
            Return True
        ElseIf TryDeleteSelectedMarkup() Then
            Return True
        ElseIf TryDeleteSelectedStamp() Then
            Return True
        ElseIf TryDeleteSelectedDimension() Then
            Return True
        ElseIf TryDeleteSelectedMeasure() Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region "ShortcutsOverview"

    Private Sub ShowShortcutOverview()
        ' The shortcut overview is the user guide opened on its shortcuts topic.
        ShowUserGuide(HelpContent.TopicShortcuts)
    End Sub

    Private Sub ShowUserGuide(Optional topic As String = "")
        ' The modal dialog is disposed when it closes. The form's font is passed on, so the dialog
        ' matches the main window's scaling.
        Using dlg As New HelpForm(topic, Font)
            dlg.ShowDialog(Me)
        End Using
    End Sub

#End Region

#Region "About"

    Private Sub ShowAboutBox()
        ' When the assembly has no version, the null-conditional call gives Nothing, and appending
        ' an empty string turns that into empty text.
        Dim version As String = GetType(Form1).Assembly.GetName().Version?.ToString & ""

        ' Licentie-status van de gebruiker op dit moment
        Dim statusText As String
        ' Any license state other than Licensed or Trial is shown as the ended, view-only status.
        Select Case LicenseManager.State
            Case LicenseManager.LicenseState.Licensed
                statusText = Tr("Licensed to: ") & LicenseManager.LicensedName
            Case LicenseManager.LicenseState.Trial
                statusText = Tr("Trial version - ") &
                             LicenseManager.TrialDaysLeft.ToString() &
                             Tr(" day(s) left")
            Case Else
                statusText = Tr("Trial ended - view-only mode")
        End Select

        MessageBox.Show(Me,
            "Mesurio PDF " & version & Environment.NewLine &
            Tr("PDF editor by Example Author") & Environment.NewLine &
            Environment.NewLine &
            statusText & Environment.NewLine &
            Environment.NewLine &
            Tr("Buy once, yours forever:") & Environment.NewLine &
            Tr("  • no subscription, no account, no online activation") & Environment.NewLine &
            Tr("  • your license never expires") & Environment.NewLine &
            Environment.NewLine &
            Tr("Uses, among others:") & Environment.NewLine &
            "  • iTextSharp.LGPLv2.Core (LGPL)" & Environment.NewLine &
            "  • PDFium / PDFiumCore" & Environment.NewLine &
            Environment.NewLine &
            Tr("See LICENSE.txt and THIRD-PARTY-NOTICES.md for license details."),
            Tr("About Mesurio PDF"), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "Combine/Split"

    Private Sub CombinePdfs()
        ' EnsureCanEdit can stop the combine before any dialog opens.
        If Not EnsureCanEdit("Combining PDFs") Then Return

        Dim initialFiles As New List(Of String)()
        ' The open document is only preselected when it has a path that still exists on disk.
        If Not String.IsNullOrWhiteSpace(currentFilePath) AndAlso File.Exists(currentFilePath) Then
            initialFiles.Add(currentFilePath)
        End If

        Dim selectedFiles As List(Of String)
        Using dlg As New CombinePdfForm(initialFiles, Me.Font)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            selectedFiles = dlg.Files
        End Using

        ' Picking fewer than two files in the dialog ends the combine without any message.
        If selectedFiles.Count < 2 Then Return

        For Each filePath As String In selectedFiles
            Dim p As String = ""
            ' Every file is checked, as the file that will be read (the open protected document
            ' reads as its working copy), before asking where to save. The first problem cancels
            ' the whole combine.
            Dim problem As String = PdfFileCheck.GetOpenProblem(GetReadablePathForCombine(filePath), p)
            If problem <> "" Then
                MessageBox.Show(Me, Path.GetFileName(filePath) & Environment.NewLine &
                                       Environment.NewLine & problem, Tr("Combine PDFs"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Next

        Dim combinedPath As String
        Using save As New SaveFileDialog()
            save.Title = Tr("Save combined PDF as")
            save.Filter = Tr("PDF Files (*.pdf)|*.pdf")
            save.DefaultExt = "pdf"
            save.AddExtension = True
            save.OverwritePrompt = True
            ' The suggested output sits next to the first file. For example, report.pdf gives
            ' report_combined.pdf.
            save.InitialDirectory = Path.GetDirectoryName(selectedFiles(0))
            save.FileName = Path.GetFileNameWithoutExtension(selectedFiles(0)) & "_combined.pdf"

            If save.ShowDialog(Me) <> DialogResult.OK Then Return
            combinedPath = save.FileName
        End Using

        For Each sourcePath As String In selectedFiles
            ' The paths are compared as full paths, ignoring case. The sources are read while the
            ' output is written, so a target equal to any source is refused.
            If String.Equals(Path.GetFullPath(sourcePath), Path.GetFullPath(combinedPath),
                             StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show(Me, Tr("The combined PDF cannot replace one of the files being combined.") &
                                    Environment.NewLine & Tr("Please choose a different file name."),
                                Tr("Combine PDFs"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Next

        ' Output is written to a unique temporary file in the session folder first and only copied
        ' over the chosen path once writing succeeds. A failed write therefore never leaves a
        ' partial file at the target.
        Dim tempPdf As String = Path.Combine(QuataviaTemp.SessionFolder,
                                              "quatavia_combine_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim pageCount As Integer = 0
        Dim oldCursor As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor

        Try
            ' A Nothing page list tells WritePdfFromParts to take every page of that file, in the
            ' order the dialog returned.
            pageCount = WritePdfFromParts(selectedFiles.Select(Function(f) New KeyValuePair(Of String, List(Of Integer))(f, Nothing)).ToList(), tempPdf)
            File.Copy(tempPdf, combinedPath, True)
        Catch ex As Exception
            ' The cursor is reset before the error box so the message is not shown with a wait
            ' cursor. The Return still runs the Finally, which deletes the temporary file.
            Me.Cursor = oldCursor
            ErrorLog.Write(ex, NameOf(CombinePdfs))
            MessageBox.Show(Me, Tr("The PDFs could not be combined:") & Environment.NewLine &
                                Environment.NewLine & ex.Message, Tr("Combine PDFs"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Me.Cursor = oldCursor
            ' A temporary file that cannot be deleted is ignored, so cleanup errors never hide the
            ' result.
            If File.Exists(tempPdf) Then
                Try
                    File.Delete(tempPdf)
                Catch
                End Try
            End If
        End Try

        ' pageCount is the number of pages actually copied, as returned by WritePdfFromParts.
        If MessageBox.Show(Me, selectedFiles.Count.ToString & Tr(" files combined into one PDF (") &
                                pageCount.ToString & Tr(" pages):") & Environment.NewLine & Environment.NewLine &
                                combinedPath & Environment.NewLine & Environment.NewLine & Tr("Do you want to open it now?"),
                            Tr("Combine PDFs"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            OpenPdfFile(combinedPath)
        End If
    End Sub

    ''' <summary>
    ''' Each part pairs a source path with 1-based page numbers, or with Nothing for all pages.
    ''' Pages are appended in part order and list order. Numbers outside 1 to NumberOfPages are
    ''' skipped without error and not counted, and repeated numbers are copied again.
    ''' </summary>
    Private Function WritePdfFromParts(parts As List(Of KeyValuePair(Of String, List(Of Integer))),
                                       outputPath As String) As Integer
        Dim pageCount As Integer = 0
        Dim readers As New List(Of iTextSharp.text.pdf.PdfReader)()
        Dim doc As iTextSharp.text.Document = Nothing

        Try
            ' FileMode.Create replaces any existing file at outputPath, and FileShare.None blocks
            ' other access while it is being written.
            Using outputStream As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None)
                doc = New iTextSharp.text.Document()
                Dim [copy] As New iTextSharp.text.pdf.PdfCopy(doc, outputStream)
                doc.Open()

                For Each part In parts
                    ' Every reader stays open until the Finally below, after the output document
                    ' has been closed.
                    Dim reader As New iTextSharp.text.pdf.PdfReader(GetReadablePathForCombine(part.Key))
                    readers.Add(reader)
                    Dim pageNumbers As IEnumerable(Of Integer) =
                        If(part.Value Is Nothing, Enumerable.Range(1, reader.NumberOfPages), part.Value)

                    For Each pageNumber As Integer In pageNumbers
                        If pageNumber >= 1 AndAlso pageNumber <= reader.NumberOfPages Then
                            [copy].AddPage([copy].GetImportedPage(reader, pageNumber))
                            pageCount += 1
                        End If
                    Next
                Next

                ' doc is set to Nothing after a normal close so the Finally does not close it a
                ' second time.
                doc.Close()
                doc = Nothing
            End Using
        Finally
            ' After an exception, the document and readers are still closed. Errors from closing
            ' are swallowed so every reader gets closed and the original exception reaches the
            ' caller.
            If doc IsNot Nothing Then
                Try
                    doc.Close()
                Catch
                End Try
            End If
            For Each reader In readers
                Try
                    reader.Close()
                Catch
                End Try
            Next
        End Try

        Return pageCount
    End Function

    Private Sub SplitDocument()
        If Not EnsureCanEdit("Splitting documents") Then Return
        ' Splitting needs both a file path, which gives the default folder and name, and a loaded
        ' document, which gives the page count.
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse
           editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return

        Dim pageCount As Integer = editorManager.Document.Pages.Count
        If pageCount < 2 Then
            MessageBox.Show(Me, Tr("This document has only one page."), Tr("Split Document"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim groups As New List(Of List(Of Integer))()
        Using dlg As New SplitPdfForm(pageCount, Me.Font)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Select Case dlg.Mode
                Case 0 ' One file per page
                    For p As Integer = 1 To pageCount
                        groups.Add(New List(Of Integer) From {p})
                    Next
                Case 1 ' Fixed number of pages
                    ' Pages per file is at least 1. For example, 7 pages with 3 per file gives
                    ' {1,2,3}, {4,5,6} and {7}.
                    Dim perFile As Integer = Math.Max(1, dlg.PagesPerFile)
                    For start As Integer = 1 To pageCount Step perFile
                        Dim g As New List(Of Integer)()
                        For p As Integer = start To Math.Min(pageCount, start + perFile - 1)
                            g.Add(p)
                        Next
                        groups.Add(g)
                    Next
                Case Else ' Page numbers and ranges
                    Try
                        ' Each comma-separated part becomes one output file. Semicolons inside a
                        ' part are turned into commas before ParsePageSelection reads it, so one
                        ' file can hold scattered pages. Parts that select nothing are dropped,
                        ' and a parse exception ends the split with its message.
                        For Each part As String In dlg.RangesText.Split(","c)
                            If String.IsNullOrWhiteSpace(part) Then Continue For
                            Dim g As List(Of Integer) = ParsePageSelection(part.Replace(";"c, ","c).Trim(), pageCount)
                            If g.Count > 0 Then groups.Add(g)
                        Next
                    Catch ex As Exception
                        MessageBox.Show(Me, ex.Message, Tr("Invalid page groups"), MessageBoxButtons.OK,
                                        MessageBoxIcon.Warning)
                        Return
                    End Try
            End Select
        End Using

        If groups.Count = 0 Then Return

        Dim baseName As String = Path.GetFileNameWithoutExtension(currentFilePath)
        Dim outputFolder As String
        Dim baseFile As String
        Using save As New SaveFileDialog()
            save.Title = Tr("Split Document - choose folder and base name")
            save.Filter = Tr("PDF Files (*.pdf)|*.pdf")
            save.DefaultExt = "pdf"
            save.AddExtension = True
            ' Only the folder and base name are taken from this dialog, and the real file names
            ' get a page suffix. Overwrite checking is therefore done later on the final names.
            save.OverwritePrompt = False
            save.InitialDirectory = Path.GetDirectoryName(currentFilePath)
            save.FileName = baseName & ".pdf"
            If save.ShowDialog(Me) <> DialogResult.OK Then Return
            outputFolder = Path.GetDirectoryName(save.FileName)
            baseFile = Path.GetFileNameWithoutExtension(save.FileName)
        End Using

        Dim outputPaths As New List(Of String)()
        For Each groupPages As List(Of Integer) In groups
            ' Names follow base_pages_description.pdf. For example, pages 1 to 3 of plan give
            ' plan_pages_1-3.pdf.
            outputPaths.Add(Path.Combine(outputFolder, baseFile & "_pages_" & DescribePages(groupPages) & ".pdf"))
        Next

        Dim originalPaths As New List(Of String)(outputPaths)
        For index As Integer = 0 To outputPaths.Count - 1
            ' Duplicates are counted among the earlier original names, not the renamed ones.
            ' Groups "1-2, 1-2" therefore give plan_pages_1-2.pdf and plan_pages_1-2_2.pdf, and a
            ' third copy would get _3.
            Dim duplicateCount As Integer =
                originalPaths.Take(index).Count(Function(p) String.Equals(
                    Path.GetFullPath(p), Path.GetFullPath(originalPaths(index)),
                    StringComparison.OrdinalIgnoreCase))
            If duplicateCount > 0 Then
                outputPaths(index) = Path.Combine(outputFolder,
                    Path.GetFileNameWithoutExtension(outputPaths(index)) & "_" &
                    (duplicateCount + 1).ToString() & ".pdf")
            End If
        Next

        ' A split is refused if any output would write over the open document's own file.
        If outputPaths.Any(
            Function(p) String.Equals(Path.GetFullPath(p), Path.GetFullPath(currentFilePath),
                                      StringComparison.OrdinalIgnoreCase)) Then
            MessageBox.Show(Me, Tr("One of the new files would replace the open document.") & Environment.NewLine &
                                Tr("Please choose a different base name."),
                            Tr("Split Document"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim existing As Integer = outputPaths.Where(Function(p) File.Exists(p)).Count()

        If existing > 0 Then
            ' Button2 makes No the default, so pressing Enter does not overwrite existing files.
            If MessageBox.Show(Me, existing.ToString() &
                                    If(existing = 1, Tr(" file already exists."), Tr(" files already exist.")) &
                                    Environment.NewLine & Environment.NewLine &
                                    Tr("Do you want to overwrite?"),
                               Tr("Split Document"), MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
        End If

        Dim tempPdf As String = Nothing
        Dim oldCursor As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Pages are copied from this temporary export, not from currentFilePath. Every group
            ' is read from the same export file.
            tempPdf = CreateTemporaryExportPdf("quatavia_split_")
            For index As Integer = 0 To groups.Count - 1
                ' Each group becomes its own PDF with a single part. Page numbers are 1-based, and
                ' out-of-range numbers are skipped by WritePdfFromParts.
                WritePdfFromParts(
                    New List(Of KeyValuePair(Of String, List(Of Integer))) From {
                        New KeyValuePair(Of String, List(Of Integer))(tempPdf, groups(index))
                    },
                    outputPaths(index))
            Next

            ' The cursor is reset before the success box. The Finally sets it again and deletes
            ' the temporary export whether or not the split succeeded.
            Me.Cursor = oldCursor
            MessageBox.Show(Me, Tr("The document was split into ") & groups.Count.ToString() &
                If(groups.Count = 1, Tr(" PDF:"), Tr(" PDFs:")) &
                Environment.NewLine & Environment.NewLine &
                outputFolder & Environment.NewLine & Environment.NewLine &
                Tr("The open document was not changed."), Tr("Split Document"),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Me.Cursor = oldCursor
            ErrorLog.Write(ex, NameOf(SplitDocument))
            MessageBox.Show(Me, Tr("The document could not be split:") & Environment.NewLine & Environment.NewLine &
                                ex.Message, Tr("Split Document"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = oldCursor
            If Not String.IsNullOrWhiteSpace(tempPdf) AndAlso File.Exists(tempPdf) Then
                Try
                    File.Delete(tempPdf)
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Shared Function DescribePages(pages As List(Of Integer)) As String
        ' Pages are de-duplicated and sorted, then consecutive runs are merged. For example,
        ' {5,1,2,3,7,8} gives "1-3_5_7-8".
        Dim sorted As List(Of Integer) = pages.Distinct().OrderBy(Function(x) x).ToList()
        Dim parts As New List(Of String)()
        Dim index As Integer = 0

        Do While index < sorted.Count
            Dim start As Integer = sorted(index)
            Dim [end] As Integer = start

            ' This extends the current run while the next sorted page follows directly after its
            ' end.
            Do While index + 1 < sorted.Count AndAlso sorted(index + 1) = [end] + 1
                index += 1
                [end] = sorted(index)
            Loop

            parts.Add(If(start = [end], start.ToString(), start.ToString() & "-" & [end].ToString()))
            index += 1
        Loop

        Dim description As String = String.Join("_", parts)
        ' Descriptions longer than 60 characters are replaced by first-last_selection. For
        ' example, {1,3,5,...,99} becomes "1-99_selection", which keeps file names short.
        If description.Length > 60 Then
            description = sorted.First().ToString() & "-" & sorted.Last().ToString() & "_selection"
        End If

        Return description
    End Function

#End Region

#Region "GeneralSub TorteNixFunctions"

    Private Sub StartZoomAnimation(targetPercent As Integer, clientPoint As Point)
        ' Both the percentage and the matching factor of the target are stored, along with the
        ' client point the zoom is anchored to.
        zoomAnimationTargetPercent = targetPercent
        zoomAnimationTarget = ZoomPercentToFactor(targetPercent)
        zoomAnimationPoint = clientPoint

        ' The timer is created once and its Tick handler attached once. Later calls reuse it, so
        ' handlers never pile up.
        If zoomAnimationTimer Is Nothing Then
            zoomAnimationTimer = New Timer()
            zoomAnimationTimer.Interval = ZOOM_ANIMATION_INTERVAL_MS
            AddHandler zoomAnimationTimer.Tick, AddressOf ZoomAnimationTimer_Tick
        End If

        ' While the animation runs, a new call only changes the target and anchor point. When it
        ' is idle, it starts the timer and runs the first tick right away instead of waiting one
        ' interval.
        If Not zoomAnimationTimer.Enabled Then
            zoomAnimationTimer.Start()
            ' Start meteen met de eerste zoomstap
            ZoomAnimationTimer_Tick(Nothing, EventArgs.Empty)
        End If
    End Sub

#End Region

End Class
