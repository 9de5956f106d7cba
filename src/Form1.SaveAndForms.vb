' Saves the edited PDF in place or under a new name, exports chosen pages to a separate PDF,
' builds a copy without editor metadata, and keeps the cache of form fields that the page views
' draw and edit. Each save path reads a PDF with iTextSharp, strips the editor metadata, stamps
' form values, comments and fresh metadata through a PdfStamper, and closes the stamper before its
' stream. SaveDocument unloads the viewer engine before it replaces the file on disk. It then
' reopens the renderer, resets the editor, reloads metadata from the saved file and restores the
' view. Form edits wait in pendingFormValues until the next save. ReloadFormFields rebuilds the
' per-page widget lists only when the file key changes.
Imports PDFiumCore
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    '------------------------------------------------------------
    ' FORMS
    '------------------------------------------------------------
#Region " Form1 "

#Region " Fields "


#End Region

#Region " Save "

    ''' <summary>
    ''' Works in two passes: it stamps the current edits into a snapshot file in the session temp
    ''' folder, then copies only the chosen pages from that snapshot with PdfCopy. The exported
    ''' pages therefore carry form values, comments and metadata as they are now, and the open file
    ''' is not touched.
    ''' </summary>
    Private Sub SavePagesAsEditablePdf()

        If Not EnsureCanEdit("Saving pages") Then Return
        If String.IsNullOrWhiteSpace(currentFilePath) Then
            MessageBox.Show(
                Localization.Tr("Please open a PDF file first."),
                Localization.Tr("Save Pages"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return
        End If

        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse metadataStore Is Nothing Then
            Return
        End If

        Dim totalPages As Integer = editorManager.Document.Pages.Count
        If totalPages <= 0 Then Return

        ' The viewer's active page takes priority over currentPageIndex. The dialog gets it as a
        ' 1-based number, so index 0 is offered as page 1.
        Dim selectedPage As Integer = Me.currentPageIndex
        If Me.continuousViewer IsNot Nothing Then
            selectedPage = Me.continuousViewer.ActivePageIndex
        End If

        Dim currentPageNumber As String = (selectedPage + 1).ToString()

        Dim pageSelection = PageSelectionForm.Ask(
            Me,
            Localization.Tr("Save Pages as Editable PDF"),
            Localization.Tr("Save..."),
            totalPages,
            selectedPage + 1)

        ' An empty or blank answer from the dialog ends the export without a message.
        If String.IsNullOrWhiteSpace(pageSelection) Then Return

        Dim selectedPages As List(Of Integer)
        Try
            ' ParsePageSelection reports bad input by throwing, and its message is shown to the
            ' user unchanged.
            selectedPages = ParsePageSelection(pageSelection, totalPages)
        Catch ex As Exception
            MessageBox.Show(
                ex.Message,
                Localization.Tr("Invalid page selection"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End Try

        If selectedPages.Count = 0 Then
            MessageBox.Show(
                Localization.Tr("No pages were selected."),
                Localization.Tr("Save Pages"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return
        End If

        Using dlg As New SaveFileDialog()
            dlg.Title = Localization.Tr("Save Pages As Mesurio PDF")
            dlg.Filter = Localization.Tr("PDF Files (*.pdf)|*.pdf")
            dlg.DefaultExt = "pdf"
            dlg.AddExtension = True
            dlg.OverwritePrompt = True

            Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(currentFilePath)
            ' For example, an open file named report.pdf gives report_pages.pdf as the suggested
            ' name.
            dlg.FileName = baseName & "_pages.pdf"

            If dlg.ShowDialog() <> DialogResult.OK Then Return
            Dim targetPath As String = dlg.FileName
            ' Both paths are expanded to full paths and compared case-insensitively, so a
            ' different spelling or casing of the open file's path is still refused.
            If String.Equals(System.IO.Path.GetFullPath(targetPath),
                             System.IO.Path.GetFullPath(currentFilePath),
                             StringComparison.OrdinalIgnoreCase) Then

                MessageBox.Show(
                    Localization.Tr("The selected pages cannot be saved over the PDF file that is currently open.") &
                    Environment.NewLine & Environment.NewLine &
                    Localization.Tr("Please choose a different file name."),
                    Localization.Tr("Save Pages"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

                Return
            End If
            ' The "N" format gives 32 hex digits with no dashes, so each export gets its own
            ' snapshot name in the session folder.
            Dim snapshotPath As String = System.IO.Path.Combine(
                QuataviaTemp.SessionFolder,
                "quatavia_pages_snapshot_" & Guid.NewGuid().ToString("N") & ".pdf")

            Dim snapshotReader As PdfReader = Nothing
            Dim snapshotStamper As PdfStamper = Nothing
            Dim sourceReader As PdfReader = Nothing
            Dim targetDocument As iTextSharp.text.Document = Nothing
            Dim targetCopy As PdfCopy = Nothing

            Try
                ' Create an editable temporary PDF containing the current annotations,
                ' comments, redactions, and Mesurio PDF metadata.
                snapshotReader = New PdfReader(GetActivePdfPath())
                ' Editor metadata already in the source is stripped first, so the metadata added
                ' at the stamper step is not stored twice.
                metadataStore.RemoveEditorMetadata(snapshotReader)

                Using fs As New System.IO.FileStream(snapshotPath,
                                                System.IO.FileMode.Create,
                                                System.IO.FileAccess.Write,
                                                System.IO.FileShare.None)
                    snapshotStamper = New PdfStamper(snapshotReader, fs)
                    ' With RotateContents off, stamped content uses the page's unrotated
                    ' coordinates.
                    snapshotStamper.RotateContents = False

                    ApplyFormValuesToStamper(snapshotStamper)
                    ApplyCommentsToStamper(snapshotStamper)
                    metadataStore.AddMetadataToStamper(snapshotStamper, editorManager)

                    ' Closing the stamper writes the PDF while the stream is still open. Setting
                    ' it to Nothing keeps the Finally block from closing it a second time.
                    snapshotStamper.Close()
                    snapshotStamper = Nothing
                End Using

                snapshotReader.Close()
                snapshotReader = Nothing

                ' Copy only the selected pages to the new document.
                sourceReader = New PdfReader(snapshotPath)
                targetDocument = New iTextSharp.text.Document()

                Using fs As New System.IO.FileStream(targetPath,
                                                System.IO.FileMode.Create,
                                                System.IO.FileAccess.Write,
                                                System.IO.FileShare.None)
                    targetCopy = New PdfCopy(targetDocument, fs)
                    targetDocument.Open()

                    ' Pages are appended in list order. The numbers are passed straight to
                    ' GetImportedPage, which counts pages from 1.
                    For Each pageNumber In selectedPages
                        Dim importedPage As PdfImportedPage = targetCopy.GetImportedPage(sourceReader, pageNumber)
                        targetCopy.AddPage(importedPage)
                    Next

                    ' Closing the Document finishes the PdfCopy output before the Using block
                    ' disposes the file stream.
                    targetDocument.Close()
                    targetDocument = Nothing
                    targetCopy = Nothing
                End Using

                sourceReader.Close()
                sourceReader = Nothing

                MessageBox.Show(
                    selectedPages.Count.ToString() &
                    Localization.Tr(" page(s) saved as a separate editable Mesurio PDF PDF.") &
                    Environment.NewLine & Environment.NewLine &
                    targetPath,
                    Localization.Tr("Pages saved"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

            Catch ex As Exception
                MessageBox.Show(
                    Localization.Tr("The pages could not be saved.") & Environment.NewLine & Environment.NewLine &
                    ex.Message,
                    Localization.Tr("Save Pages"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            Finally
                ' An object is still non-Nothing here only when an exception stopped the normal
                ' path. Close errors are swallowed so the remaining objects are still released.
                If targetCopy IsNot Nothing Then
                    Try
                        targetCopy.Close()
                    Catch
                    End Try
                End If
                If targetDocument IsNot Nothing Then
                    Try
                        targetDocument.Close()
                    Catch
                    End Try
                End If
                If sourceReader IsNot Nothing Then
                    Try
                        sourceReader.Close()
                    Catch
                    End Try
                End If

                If snapshotStamper IsNot Nothing Then
                    Try
                        snapshotStamper.Close()
                    Catch
                    End Try
                End If
                If snapshotReader IsNot Nothing Then
                    Try
                        snapshotReader.Close()
                    Catch
                    End Try
                End If
                ' The snapshot is deleted on success and on failure alike.
                If System.IO.File.Exists(snapshotPath) Then
                    Try
                        System.IO.File.Delete(snapshotPath)
                    Catch
                    End Try
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when the file has been written, reopened and shown again. Every other path
    ''' returns False, including cancelled dialogs, redaction marks left in place, a failed reopen
    ''' and exceptions. A normal save writes to a temp file next to the original and then replaces
    ''' the original. Save As writes straight to the chosen path.
    ''' </summary>
    Private Function SaveDocument(Optional ByVal saveAs As Boolean = False) As Boolean
        If Not EnsureCanEdit("Saving") Then Return False
        If String.IsNullOrWhiteSpace(currentFilePath) Then Return False

        ' If the user chooses No, the marks stay unapplied and the save goes on. If they choose
        ' Yes but marks remain after ApplyRedactions, the save stops.
        If RedactionMarkCount > 0 Then
            Dim decision = MessageBox.Show(
            Me,
            Localization.Pick(
                "There are redaction marks that have not been applied yet. Without applying them, nothing is removed." &
                Environment.NewLine & Environment.NewLine &
                "Apply them now?",
                "Er zijn zwartlak-markeringen die nog niet zijn toegepast. Zonder toepassen wordt er niets verwijderd." &
                Environment.NewLine & Environment.NewLine &
                "Nu toepassen?"),
            Localization.Pick("Redact", "Zwartlakken"),
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Warning)

            If decision = DialogResult.Cancel Then Return False

            If decision = DialogResult.Yes Then
                ApplyRedactions()
                If RedactionMarkCount > 0 Then Return False
            End If
        End If

        Dim targetPath As String = currentFilePath
        ' An untitled document has no real file to overwrite, so it always goes through the Save
        ' As dialog.
        If untitledDocument Then saveAs = True
        If saveAs Then
            Using dlg As New SaveFileDialog()
                If untitledDocument Then
                    ' The suggested folder is used only when it is set and still exists. Otherwise
                    ' the dialog opens in My Documents.
                    dlg.InitialDirectory =
                    If(untitledSuggestedFolder <> "" AndAlso
                       IO.Directory.Exists(untitledSuggestedFolder), untitledSuggestedFolder, Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
                End If
                dlg.Filter = Localization.Tr("PDF Files (*.pdf)|*.pdf")
                dlg.FileName = System.IO.Path.GetFileName(currentFilePath)

                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                targetPath = dlg.FileName
            End Using
        End If

        ' This is a plain case-insensitive string compare, so choosing the current file again in
        ' Save As still takes the temp-file route.
        Dim saveToSameFile As Boolean = String.Equals(
    targetPath,
    currentFilePath,
    StringComparison.OrdinalIgnoreCase)

        ' The temp file sits in the same folder as the current file, so the later Move only
        ' renames within that folder.
        Dim tempPath As String = System.IO.Path.Combine(
    System.IO.Path.GetDirectoryName(currentFilePath),
    "temp_save_" & Guid.NewGuid().ToString("N") & ".pdf")

        Dim outputPath As String = If(saveToSameFile, tempPath, targetPath)
        Dim viewerUnloaded As Boolean = False
        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing
        ' The page and scroll anchor are captured before the viewer is cleared, so the view can be
        ' restored after the reload or after a failure.
        Dim activePageIndex As Integer = Me.currentPageIndex
        Dim viewAnchor As ContinuousPdfViewer.ViewAnchor? = Nothing

        If Me.continuousViewer IsNot Nothing Then
            activePageIndex = Me.continuousViewer.ActivePageIndex
            viewAnchor = Me.continuousViewer.CaptureViewAnchor()
        End If
        Try
            Dim sourcePdfPath As String = GetActivePdfPath()
            reader = New PdfReader(sourcePdfPath)
            ' Eerst bestaande Mesurio PDF-metadata weghalen.
            ' Zo worden oude markeringen, opmerkingen en lijnen niet dubbel opgeslagen.
            metadataStore.RemoveEditorMetadata(reader)

            Using fs As New System.IO.FileStream(outputPath,
                                        IO.FileMode.Create,
                                        System.IO.FileAccess.Write,
                                        System.IO.FileShare.None)
                stamper = New PdfStamper(reader, fs)
                stamper.RotateContents = False
                ' Only this full save applies document security. The page export and the
                ' metadata-free copy do not call ApplySecurityToStamper.
                ApplySecurityToStamper(stamper)
                ApplyFormValuesToStamper(stamper)
                ApplyCommentsToStamper(stamper)

                ' Nieuwe Mesurio PDF-metadata opnieuw toevoegen.
                metadataStore.AddMetadataToStamper(stamper, editorManager)

                stamper.Close()
                stamper = Nothing
            End Using

            reader.Close()
            reader = Nothing
            ' The viewer and renderer are released before the file is replaced, so the renderer no
            ' longer holds the current file open. viewerUnloaded tells the Catch block to reload
            ' them.
            UnloadViewerEngine()
            viewerUnloaded = True

            '----------------------------------------------------------------
            ' Als dit een normale save is, gebruikten we eerst een tijdelijk
            ' bestand. Nu vervangen we het originele PDF-bestand.
            '
            ' Bij Save As gebruiken we de gekozen naam direct. In dat geval kan
            ' het origineel gewoon open blijven staan.
            '----------------------------------------------------------------
            If saveToSameFile Then
                ' The original is deleted before the move. If the Move then fails, only the temp
                ' file holds the saved data, and the Catch block keeps it because currentFilePath
                ' no longer exists.
                If IO.File.Exists(currentFilePath) Then
                    IO.File.Delete(currentFilePath)
                End If

                IO.File.Move(tempPath, currentFilePath)
                targetPath = currentFilePath
            End If

            currentFilePath = targetPath
            untitledDocument = False
            AddRecentFile(currentFilePath)

            ' The previous working copy is discarded. A new decrypted one is created only when
            ' documentSecurity is set, so for unsecured files workingPdfPath stays empty.
            Dim oldWorkingPath As String = workingPdfPath
            workingPdfPath = ""

            If Not String.IsNullOrWhiteSpace(oldWorkingPath) AndAlso System.IO.File.Exists(oldWorkingPath) Then
                Try
                    System.IO.File.Delete(oldWorkingPath)
                Catch
                End Try
            End If

            If documentSecurity IsNot Nothing Then
                workingPdfPath = CreateDecryptedWorkingCopy(
            currentFilePath,
            documentSecurity.PasswordForOpening)
            End If

            If pdfRenderer Is Nothing Then
                pdfRenderer = New PdfiumRenderer()
            End If

            ' The renderer opens whatever GetActivePdfPath now returns. If that fails, the file is
            ' already saved, but the editor and viewer are not reloaded.
            If Not pdfRenderer.Open(GetActivePdfPath()) Then
                MessageBox.Show(
                    Localization.Tr("The saved PDF file could not be reopened."),
                    Localization.Tr("Save"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)

                Return False
            End If

            ' The editor is reset to an empty document for the saved path before its metadata is
            ' loaded from the new file.
            editorManager.NewDocument(currentFilePath, pdfRenderer)

            ' De nieuwe editor-metadata wordt expres ook opnieuw vanuit het net
            ' opgeslagen PDF-bestand geladen. Daarmee weet je zeker dat deze
            ' opmerkingen, markeringen/lijnen en tekstvakken echt in het bestand
            ' staan en niet alleen nog in de live-weergave.
            metadataStore.LoadFromPdf(
            GetActivePdfPath(),
            editorManager
        )

            ' BeginDocumentReload, LoadDocument and RefreshAfterDocumentReload run in that order,
            ' so the captured page and anchor are applied to the newly loaded document.
            If Me.continuousViewer IsNot Nothing Then
                Me.continuousViewer.BeginDocumentReload()
                Me.continuousViewer.LoadDocument(pdfRenderer, editorManager)
                Me.continuousViewer.RefreshAfterDocumentReload(
            activePageIndex,
            viewAnchor)
            End If

            ' The page index is clamped to the new page count. For example, index 9 with 5 pages
            ' gives 4, and a document with 0 pages gives 0.
            If pdfRenderer.PageCount > 0 Then
                currentPageIndex = Math.Max(
                    0,
                    Math.Min(activePageIndex, pdfRenderer.PageCount - 1))
            Else
                currentPageIndex = 0
            End If

            ' All three change flags are cleared: the document flag, the undo manager's saved
            ' point and structuralDocumentModified. ConfirmDiscardOrSaveChanges reads the last
            ' two.
            editorManager.Document.IsModified = False
            If undoRedoManager IsNot Nothing Then
                undoRedoManager.MarkSaved()
            End If
            structuralDocumentModified = False

            UpdateSecurityUi()

            Return True

        Catch ex As Exception
            ' The stamper and reader are closed here only if the exception came before they were
            ' closed on the normal path.
            Try
                If stamper IsNot Nothing Then stamper.Close()
            Catch
            End Try

            Try
                If reader IsNot Nothing Then reader.Close()
            Catch
            End Try

            ' The temp file is deleted only while the original still exists. If the
            ' delete-and-move step failed halfway, the temp file may be the only copy of the saved
            ' data.
            If System.IO.File.Exists(tempPath) AndAlso System.IO.File.Exists(currentFilePath) Then
                Try
                    System.IO.File.Delete(tempPath)
                Catch
                End Try
            End If

            ' Reloading is tried only if the viewer was unloaded. Its errors are swallowed so the
            ' original save error is still the one shown.
            If viewerUnloaded Then
                Try
                    If pdfRenderer Is Nothing Then
                        pdfRenderer = New PdfiumRenderer()
                    End If
                    If pdfRenderer.Open(GetActivePdfPath()) AndAlso Me.continuousViewer IsNot Nothing Then
                        Me.continuousViewer.BeginDocumentReload()
                        Me.continuousViewer.LoadDocument(pdfRenderer, editorManager)
                        Me.continuousViewer.RefreshAfterDocumentReload(activePageIndex, viewAnchor)
                    End If
                Catch
                End Try
            End If

            MessageBox.Show(
                Localization.Tr("Save failed:") & Environment.NewLine & Environment.NewLine &
                ex.Message,
                Localization.Tr("Save"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the caller may go on and drop the current document. Without edit rights,
    ''' or with no changes, it returns True at once. Yes returns the result of an in-place save, No
    ''' returns True, and Cancel returns False.
    ''' </summary>
    Private Function ConfirmDiscardOrSaveChanges() As Boolean
        If Not LicenseManager.CanEdit Then Return True

        ' A document counts as changed when either structuralDocumentModified or the undo
        ' manager's IsModified is set.
        Dim hasChanges As Boolean = structuralDocumentModified
        If undoRedoManager IsNot Nothing Then
            hasChanges = hasChanges OrElse undoRedoManager.IsModified
        End If

        If Not hasChanges Then Return True

        Select Case MessageBox.Show(
            Localization.Tr("There are unsaved changes.") & Environment.NewLine & Environment.NewLine &
            Localization.Tr("Do you want to save the changes first?"),
            Localization.Tr("Save changes"),
            MessageBoxButtons.YesNoCancel,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button1)

            Case DialogResult.Yes
                Return SaveDocument(False)

            Case DialogResult.No
                Return True

            Case DialogResult.Cancel
                Return False
        End Select

        ' Any other dialog result is treated like Cancel.
        Return False
    End Function


    ''' <summary>
    ''' Writes a temp copy in the session folder with the editor metadata removed, the pending form
    ''' values applied and the comments removed, and returns its path. The caller owns that file.
    ''' Bad input throws before any file is created. On failure the partial file is deleted and the
    ''' exception is rethrown.
    ''' </summary>
    Private Function CreateMetadataFreePdfCopy(ByVal sourcePath As String) As String
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException(Localization.Tr("No source file specified."), NameOf(sourcePath))
        End If

        If Not System.IO.File.Exists(sourcePath) Then
            Throw New System.IO.FileNotFoundException(Localization.Tr("The source file does not exist."), sourcePath)
        End If

        If metadataStore Is Nothing Then
            Throw New InvalidOperationException("EditorMetadataStore has not been initialized.")
        End If

        Dim tempPath As String = System.IO.Path.Combine(
QuataviaTemp.SessionFolder,
"quatavia_clean_export_" & Guid.NewGuid().ToString("N") & ".pdf")

        Dim reader As PdfReader = Nothing
        Dim stamper As PdfStamper = Nothing

        Try
            reader = New PdfReader(sourcePath)
            metadataStore.RemoveEditorMetadata(reader)

            Using fs As New System.IO.FileStream(
            tempPath,
            System.IO.FileMode.Create,
            System.IO.FileAccess.Write,
            System.IO.FileShare.None)

                stamper = New PdfStamper(reader, fs)
                stamper.RotateContents = False
                ApplyFormValuesToStamper(stamper)
                RemoveCommentsFromStamper(stamper)

                stamper.Close()
                stamper = Nothing
            End Using

            reader.Close()
            reader = Nothing

            Return tempPath

        Catch
            Try
                If stamper IsNot Nothing Then stamper.Close()
            Catch
            End Try

            Try
                If reader IsNot Nothing Then reader.Close()
            Catch
            End Try

            If System.IO.File.Exists(tempPath) Then
                Try
                    System.IO.File.Delete(tempPath)
                Catch
                End Try
            End If

            ' A bare Throw rethrows the original exception with its stack trace intact.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The viewer is cleared before the renderer it draws from is closed. Close errors are ignored,
    ''' so this can be called whatever state the renderer is in.
    ''' </summary>
    Private Sub UnloadViewerEngine()
        If Me.continuousViewer IsNot Nothing Then
            Me.continuousViewer.ClearDocument()
        End If

        If pdfRenderer IsNot Nothing Then
            Try
                pdfRenderer.Close()
            Catch
            End Try
        End If
    End Sub

#End Region

#Region " Forms "
    ''' <summary>
    ''' Connects the shared PdfPageView callbacks to this form, so every page view gets its widgets,
    ''' value changes, edit checks and navigation from here. The highlight setting is read from
    ''' AppSettings and defaults to on.
    ''' </summary>
    Private Sub SetupForms()
        PdfPageView.FormWidgetProvider = AddressOf GetFormWidgetsForPage
        PdfPageView.FormValueChanged = AddressOf OnFormValueChanged
        PdfPageView.FormEditAllowed = Function() EnsureCanEdit("Filling in forms")
        PdfPageView.FormNavigate = AddressOf NavigateFormField
        PdfPageView.ShowFormFieldHighlight = AppSettings.GetBoolean("HighlightFormFields", True)
        If Me.mnuHighlightFormFields IsNot Nothing Then
            Me.mnuHighlightFormFields.Checked = PdfPageView.ShowFormFieldHighlight
        End If
        ' Every DocumentChanged event leads to a deferred ReloadFormFields call.
        If Me.continuousViewer IsNot Nothing Then AddHandler Me.continuousViewer.DocumentChanged, AddressOf ContinuousViewer_DocumentChangedForms
    End Sub

    Private Function CreateFormMenuItems() As ToolStripItem()
        ' The menu check mark is read from PdfPageView.ShowFormFieldHighlight, so it matches the
        ' setting SetupForms loaded.
        Me.mnuHighlightFormFields = Me.CreateMenuItem(Localization.Tr("Highlight &Form Fields"), "", AddressOf Me.ToggleFormFieldHighlight, False)
        Me.mnuHighlightFormFields.Checked = PdfPageView.ShowFormFieldHighlight
        Return New ToolStripItem() {Me.mnuHighlightFormFields, Me.CreateMenuItem(Localization.Tr("Fla&tten Form Fields..."), "", AddressOf Me.FlattenFormFields, True)}
    End Function

    Private Sub ToggleFormFieldHighlight()
        ' The new state is saved right away, so it carries over to the next session through the
        ' same "HighlightFormFields" key.
        PdfPageView.ShowFormFieldHighlight = Not PdfPageView.ShowFormFieldHighlight
        AppSettings.SetBoolean("HighlightFormFields", PdfPageView.ShowFormFieldHighlight)
        If Me.mnuHighlightFormFields IsNot Nothing Then
            Me.mnuHighlightFormFields.Checked = PdfPageView.ShowFormFieldHighlight
        End If
        If Me.continuousViewer IsNot Nothing Then Me.continuousViewer.InvalidateFormFields()
    End Sub

    Private Sub UpdateFormFillMode(ByVal tool As EditorTool)
        ' The active form editor is committed before form filling can be turned off, so typed text
        ' is stored. Filling stays enabled only for the Select and Pan tools.
        PdfPageView.CommitActiveFormEditor()
        PdfPageView.FormFillEnabled = tool = EditorTool.Select OrElse tool = EditorTool.Pan
        If Me.continuousViewer IsNot Nothing Then Me.continuousViewer.InvalidateFormFields()
    End Sub

    ''' <summary>
    ''' Clearing formFieldsKey forces the next ReloadFormFields call to read the fields again,
    ''' whatever file is open.
    ''' </summary>
    Private Sub ResetFormFields()
        PdfPageView.CommitActiveFormEditor()
        Me.pendingFormValues.Clear()
        Me.formFields = New List(Of PdfFormField)()
        Me.formWidgetsByPage.Clear()
        Me.formFieldsKey = ""
    End Sub

    Private Sub ContinuousViewer_DocumentChangedForms()
        ' BeginInvoke needs a live window handle, so the reload is queued only while the form
        ' exists and is not being disposed. It then runs after the event handler returns.
        If Me.IsHandleCreated AndAlso Not Me.IsDisposed AndAlso Not Me.Disposing Then
            Me.BeginInvoke(New Action(AddressOf ReloadFormFields))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the field list and the per-page widget lists only when the file key changes. It
    ''' re-applies unsaved edits to the fresh fields and then repaints the form fields.
    ''' </summary>
    Private Sub ReloadFormFields()
        If Me.IsDisposed Then Return
        Dim renderer = TryCast(pdfRenderer, PdfiumRenderer)
        ' With no open PdfiumRenderer or no current file, the cache is emptied and the key is
        ' reset.
        If renderer Is Nothing OrElse Not renderer.IsOpen OrElse String.IsNullOrWhiteSpace(currentFilePath) Then
            Me.formFields = New List(Of PdfFormField)()
            Me.formWidgetsByPage.Clear()
            Me.formFieldsKey = ""
            Return
        End If
        Dim activePath As String = GetActivePdfPath()
        Dim key As String
        Try
            ' The key joins the active path, the file's last-write time in UTC ticks and the page
            ' count with "|". If the timestamp cannot be read, the path alone is used as the key.
            key = activePath & "|" & IO.File.GetLastWriteTimeUtc(activePath).Ticks.ToString() & "|" & renderer.PageCount.ToString()
        Catch
            key = activePath
        End Try
        ' A matching key means the same file in the same state, so the cached fields are kept and
        ' no pending edits are touched.
        If key = Me.formFieldsKey Then
            Return
        End If
        PdfPageView.CommitActiveFormEditor()
        Dim fields As List(Of PdfFormField)
        Try
            ' The callback lets the renderer convert each widget's page rectangle into view
            ' coordinates. A read failure leaves the document with no fields rather than stopping
            ' the reload.
            fields = PdfFormReader.ReadFields(activePath, Function(pageIndex, left, top, height, width) renderer.PageToViewRect(pageIndex, left, top, height, width))
        Catch
            fields = New List(Of PdfFormField)()
        End Try
        Dim fieldNames As New HashSet(Of String)(fields.Select(Function(f) f.Name), StringComparer.Ordinal)
        For Each field In fields
            Dim pending As String = Nothing
            ' A pending value that now equals the field's OriginalValue is dropped. For example,
            ' pending "Yes" against "Yes" in the file is removed, while pending "No" becomes the
            ' field's value.
            If Me.pendingFormValues.TryGetValue(field.Name, pending) Then
                If String.Equals(pending, field.OriginalValue, StringComparison.Ordinal) Then
                    Me.pendingFormValues.Remove(field.Name)
                Else
                    field.Value = pending
                End If
            End If
        Next
        ' Pending values for names that are no longer in the file are discarded, so they cannot be
        ' written at the next save.
        For Each pendingName In Me.pendingFormValues.Keys.ToList()
            If Not fieldNames.Contains(pendingName) Then
                Me.pendingFormValues.Remove(pendingName)
            End If
        Next
        Me.formFields = fields
        Me.formWidgetsByPage.Clear()
        ' Widgets are grouped by page index, so GetFormWidgetsForPage can answer with a single
        ' dictionary lookup.
        For Each field In fields
            For Each widget In field.Widgets
                Dim list As List(Of PdfFormWidget) = Nothing
                If Not Me.formWidgetsByPage.TryGetValue(widget.PageIndex, list) Then
                    list = New List(Of PdfFormWidget)()
                    Me.formWidgetsByPage(widget.PageIndex) = list
                End If
                list.Add(widget)
            Next
        Next
        For Each list In Me.formWidgetsByPage.Values
            ' Each page's list is sorted by TabIndex in ascending order.
            list.Sort(Function(a, b) a.TabIndex.CompareTo(b.TabIndex))
        Next
        ' The key is stored only after the lists are rebuilt, so an exception earlier in this
        ' method leaves the old key and the next call tries again.
        Me.formFieldsKey = key
        If Me.continuousViewer IsNot Nothing Then Me.continuousViewer.InvalidateFormFields()
    End Sub

    ''' <summary>
    ''' Returns Nothing, not an empty list, for pages without widgets, so callers must check for
    ''' Nothing.
    ''' </summary>
    Private Function GetFormWidgetsForPage(ByVal pageIndex As Integer) As List(Of PdfFormWidget)
        Dim widgets As List(Of PdfFormWidget) = Nothing
        If Me.formWidgetsByPage.TryGetValue(pageIndex, widgets) Then
            Return widgets
        End If
        Return Nothing
    End Function

    Public ReadOnly Property HasFormFields As Boolean
        Get
            Return Me.formFields IsNot Nothing AndAlso Me.formFields.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' pendingFormValues holds only fields whose IsChanged is set, and a field edited back to its
    ''' original value is removed. Every change, even a change back, still marks the document
    ''' modified.
    ''' </summary>
    Private Sub OnFormValueChanged(ByVal field As PdfFormField)
        If field.IsChanged Then
            Me.pendingFormValues(field.Name) = field.Value
        Else
            Me.pendingFormValues.Remove(field.Name)
        End If
        Me.structuralDocumentModified = True
        If Me.editorManager IsNot Nothing AndAlso Me.editorManager.Document IsNot Nothing Then
            Me.editorManager.Document.IsModified = True
        End If
        Me.UpdateFormTitle()
        If Me.continuousViewer IsNot Nothing Then Me.continuousViewer.InvalidateFormFields()
    End Sub

#End Region

#End Region

End Class
