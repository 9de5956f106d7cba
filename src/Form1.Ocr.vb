' Adds OCR, licensing checks and in-app purchase to the main form, plus small holder types for
' search hits, PDF security state and toolbar groups. RecognizeTextOcr wraps RecognizeTextOcrCore,
' which checks edit rights, the open document, a Pdfium renderer and the installed Windows OCR
' languages before asking which pages and language to use. It then skips pages that already have
' text and recognizes the rest on a background task under a progress dialog. RecognizePageAsync
' renders each page to a bitmap and scales the word boxes back to page units. Last,
' ApplyOcrTextLayer adds the text and a summary is shown.
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    Partial Private Class RecoveryInfo
        Public Property ProcessId As Integer
        Public Property PageCount As Integer
    End Class

    Private Class SearchHit
        Public Property PageIndex As Integer
        ''' <summary>
        ''' Starts as an empty list, so code can add rectangles without a null check.
        ''' </summary>
        Public Property Rects As New List(Of RectangleF)
    End Class

    Private NotInheritable Class PdfSecurityState
        Public UserPassword As String = ""
        Public OwnerPassword As String = ""
        ''' <summary>
        ''' Starts with every permission bit set, so a state built without reading a document allows
        ''' all actions.
        ''' </summary>
        Public Permissions As Integer = Form1.ALL_PDF_PERMISSIONS
        Public FullAccess As Boolean = False
        ReadOnly Property CanModify As Boolean
            Get
                ' FullAccess overrides the bits; otherwise the modify-contents bit alone decides.
                Return FullAccess OrElse (Permissions And PdfWriter.ALLOW_MODIFY_CONTENTS) <> 0
            End Get
        End Property
        ReadOnly Property CanPrint As Boolean
            Get
                ' Only the degraded-printing bit is tested here.
                Return FullAccess OrElse (Permissions And PdfWriter.ALLOW_DEGRADED_PRINTING) <> 0
            End Get
        End Property
        ReadOnly Property CanCopy As Boolean
            Get
                Return FullAccess OrElse (Permissions And PdfWriter.ALLOW_COPY) <> 0
            End Get
        End Property
        ReadOnly Property PasswordForOpening As String
            Get
                ' When an owner password is set it is preferred to the user password for opening
                ' the file.
                Return If(OwnerPassword <> "", OwnerPassword, UserPassword)
            End Get
        End Property
    End Class

    ' One drop-down menu in the toolbar and the buttons it contains
    Private Class ToolGroup
        Public Key As String = ""
        Public Title As String = ""
        Public ReadOnly Members As New List(Of Button)
        Public ReadOnly Labels As New List(Of String)
        ''' <summary>
        ''' Current and GroupButton stay Nothing until a caller assigns them.
        ''' </summary>
        Public Current As Button = Nothing
        Public GroupButton As Button = Nothing
    End Class

    ''' <summary>
    ''' Handles the Shown event of the Form1 control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Async Sub Form1_Shown_Licensing(sender As Object, e As EventArgs) Handles Me.Shown
        ' Licensing is initialized before the Store refresh and the title update, which both
        ' depend on the license state.
        LicenseManager.EnsureInitialized()
        If StoreLicense.IsStoreVersion Then
            ' Any failure of the Store refresh is ignored, so the form still opens and the title
            ' uses whatever state LicenseManager already holds.
            Try
                Await StoreLicense.RefreshAsync(Me.Handle)
            Catch
            End Try
        End If
        UpdateFormTitle()
        ' After an expired trial the license dialog opens at once, with an empty argument.
        If LicenseManager.State = LicenseManager.LicenseState.TrialExpired Then
            ShowLicenseDialog("")
        End If
    End Sub

    ''' <summary>
    ''' Shows the in-app purchase dialog and reports the outcome.
    ''' </summary>
    Private Async Sub BuyInStore()
        Dim message As String = Await StoreLicense.PurchaseAsync(Me.Handle)
        UpdateFormTitle()
        ' A non-empty message from PurchaseAsync is shown as a warning. With no message, thanks
        ' are shown only when the state is now Licensed; otherwise nothing is shown.
        If message <> "" Then
            MessageBox.Show(Me, message, Localization.Pick("Torvador PDF License", "Torvador PDF-licentie"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ElseIf LicenseManager.State = LicenseManager.LicenseState.Licensed Then
            MessageBox.Show(Me, Localization.Pick("Thank you for buying Torvador PDF!", "Bedankt voor het kopen van Torvador PDF!"), Localization.Pick("Torvador PDF License", "Torvador PDF-licentie"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Recognizes the text in the scanned pages of the open PDF with OCR and adds the
    ''' recognized words as an invisible, selectable text layer on top of those pages.
    ''' </summary>
    Private Async Sub RecognizeTextOcr()
        ' Any exception from the core routine, including a failure rethrown from the progress
        ' dialog, ends up here as a single error box.
        Try
            Await RecognizeTextOcrCore()
        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("Text recognition failed:") & Environment.NewLine & Environment.NewLine & ex.Message,
                            Localization.Tr("Recognize Text (OCR)"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Function RecognizeTextOcrCore() As Task
        Const Title As String = "Recognize Text (OCR)"
        If Not EnsureCanEdit("Recognizing text") Then Exit Function
        ' Without a file path, an open renderer and an editor document, the command does nothing
        ' and shows no message.
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse pdfRenderer Is Nothing OrElse
           Not pdfRenderer.IsOpen OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Exit Function

        ' Text recognition works on the page image, so the pages must be rendered. A
        ' renderer that cannot rasterize pages cannot do OCR.
        Dim pdfium = TryCast(pdfRenderer, PdfiumRenderer)
        If pdfium Is Nothing Then Exit Function

        '--- the OCR languages announced by the OS ---
        Dim languages As List(Of Windows.Globalization.Language)
        ' The language list is read in a Try because the Windows OCR API can throw when it is not
        ' available on the system.
        Try
            languages = Windows.Media.Ocr.OcrEngine.AvailableRecognizerLanguages.ToList()
        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("Text recognition is not available on this computer.") & Environment.NewLine & Environment.NewLine & ex.Message,
                            Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End Try
        If languages.Count = 0 Then
            MessageBox.Show(Me, Localization.Tr("No text recognition languages are installed in Windows.") & Environment.NewLine & Environment.NewLine &
                            Localization.Tr("Add a language in Windows Settings > Time & language > Language & region ") &
                            Localization.Pick("(with the 'Optical character recognition' feature), then try again.", "(met de functie 'Optische tekenherkenning') en probeer het opnieuw."),
                            Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        '--- which pages, and in which language? ---
        Dim defaultIndex As Integer = GetDefaultOcrLanguageIndex(languages)
        Dim namedLanguages As String() = languages.Select(Function(lang) lang.DisplayName).ToArray()
        Dim pageCount As Integer = editorManager.Document.Pages.Count
        Dim currentIndex As Integer = currentPageIndex
        If continuousViewer IsNot Nothing Then
            currentIndex = continuousViewer.ActivePageIndex
        End If
        ' This keeps the start page in range. With 5 pages and index 7 it becomes 4. With 0 pages
        ' Min gives -1 and Max raises it to 0.
        currentIndex = Math.Max(0, Math.Min(currentIndex, pageCount - 1))
        Dim selection As String = PageSelectionForm.AskWithChoice(Me, Localization.Tr(Title),
            Localization.Tr("Recognize"), pageCount, currentIndex + 1, Localization.Tr("Language of the text"), namedLanguages, defaultIndex)
        ' An empty or blank answer means the dialog was cancelled.
        If String.IsNullOrWhiteSpace(selection) Then Exit Function

        Dim pageNumbers As List(Of Integer)
        Try
            ' ParsePageSelection throws on bad input, and its message is shown as the warning
            ' text.
            pageNumbers = ParsePageSelection(selection, pageCount)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Localization.Tr("Invalid page selection"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End Try
        If pageNumbers.Count = 0 Then Exit Function
        ' The clamped defaultIndex picks the language. Its tag is saved under "OcrLanguage" before
        ' the engine is created, so the choice is kept even when the engine fails to start.
        defaultIndex = Math.Max(0, Math.Min(defaultIndex, languages.Count - 1))
        Dim language As Windows.Globalization.Language = languages(defaultIndex)
        AppSettings.SetString("OcrLanguage", language.LanguageTag)
        Dim engine As Windows.Media.Ocr.OcrEngine = Windows.Media.Ocr.OcrEngine.TryCreateFromLanguage(language)
        If engine Is Nothing Then
            MessageBox.Show(Me, Localization.Tr("Text recognition for ") & language.DisplayName & Localization.Tr(" could not be started."),
                            Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End If

        '--- which pages still have to be recognized? ---
        Dim pagesToDo As New List(Of Integer)()
        Dim pagesAlreadyDone As Integer = 0
        ' The selection is 1-based and may repeat or be unordered. "3,1,3" becomes 1 and 3, and
        ' these are checked as page indexes 0 and 2.
        For Each pageNumber As Integer In pageNumbers.Distinct().OrderBy(Function(n) n)
            If PageHasRealText(pdfium, pageNumber - 1) Then
                pagesAlreadyDone += 1
            Else
                pagesToDo.Add(pageNumber - 1)
            End If
        Next
        ' When every chosen page already has text, the wording depends on how many pages were
        ' selected, not on how many were checked.
        If pagesToDo.Count = 0 Then
            MessageBox.Show(Me, If(pageNumbers.Count = 1,
                                   Localization.Tr("This page already contains text. Text recognition is only needed for scanned pages."),
                                   Localization.Tr("These pages already contain text. Text recognition is only needed for scanned pages.")),
                            Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        Dim recognizedLines As New Dictionary(Of Integer, List(Of OcrLineBox))()
        Dim recognizedWords As Integer = 0
        Dim cancelled As Boolean = False
        Using progressForm As New OcrProgressForm(Localization.Tr(Title), Me.Font) With {.PageCount = pagesToDo.Count}
            ' The work runs on a thread-pool task. Cancellation is checked only between pages, so
            ' a page already being recognized finishes first.
            progressForm.Work = Function() Task.Run(Async Function()
                                                        For Each pageIndex As Integer In pagesToDo
                                                            If progressForm.CancelRequested Then Exit For

                                                            Dim lines As List(Of OcrLineBox) = Await RecognizePageAsync(engine, pdfium, pageIndex)
                                                            ' Pages are keyed by zero-based index. A page with
                                                            ' no words still gets an entry, holding an empty
                                                            ' list.
                                                            recognizedLines(pageIndex) = lines
                                                            For Each line As OcrLineBox In lines
                                                                recognizedWords += line.Words.Count
                                                            Next
                                                            progressForm.ReportPageDone()
                                                        Next
                                                    End Function)
            progressForm.ShowDialog(Me)
            ' The results dictionary and counters are read only after ShowDialog returns.
            cancelled = progressForm.CancelRequested
            If progressForm.Failure IsNot Nothing Then
                ' A failure captured by the progress form is rethrown here with the original
                ' exception as the inner exception, and RecognizeTextOcr reports it.
                Throw New InvalidOperationException(progressForm.Failure.Message, progressForm.Failure)
            End If
        End Using
        ' Nothing is written when no words were found. After a cancel this exits without a
        ' message.
        If recognizedLines.Count = 0 OrElse recognizedWords = 0 Then
            If Not cancelled Then
                MessageBox.Show(Me, Localization.Tr("No text was found on the selected pages."),
                                Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Exit Function
        End If

        '--- add the recognized text as an invisible text layer ---
        Dim firstRecognized As Integer = recognizedLines.Keys.Min()
        ApplyOcrTextLayer(recognizedLines, firstRecognized)

        Dim message As String = Localization.Tr("Text recognized on ") & recognizedLines.Count.ToString() &
            If(recognizedLines.Count = 1, Localization.Tr(" page"), Localization.Tr(" pages")) &
            " (" & recognizedWords.ToString() & Localization.Tr(" words).") & Environment.NewLine & Environment.NewLine &
            Localization.Tr("You can now search, select and copy this text. Save the PDF to keep it.")
        ' The summary adds a line about skipped pages and, when stopped early, a line about the
        ' cancel.
        If pagesAlreadyDone > 0 Then
            message &= Environment.NewLine & Environment.NewLine & pagesAlreadyDone.ToString() &
                If(pagesAlreadyDone = 1, Localization.Tr(" page was"), Localization.Tr(" pages were")) &
                Localization.Tr(" skipped because it already contains text.")
        End If
        If cancelled Then
            message &= Environment.NewLine & Environment.NewLine & Localization.Tr("Recognition was stopped before all pages were done.")
        End If
        MessageBox.Show(Me, message, Localization.Tr(Title), MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Function

    Private Shared Async Function RecognizePageAsync(engine As Windows.Media.Ocr.OcrEngine, pdfium As PdfiumRenderer, pageIndex As Integer) As Task(Of List(Of OcrLineBox))
        Dim pageBounds As SizeF = pdfium.GetPageSize(pageIndex)
        ' If the page size is in points (72 per inch), 25/6 gives 300 pixels per inch. A 612 x 792
        ' page renders at about 2550 x 3300.
        Dim scale As Single = 25 / 6.0F ' about 300 DPI
        ' The engine's size limit minus one is used, but never less than 1000, as the cap on the
        ' longer side of the image.
        Dim maximumDimension As Single = Math.Max(1000L, CLng(Windows.Media.Ocr.OcrEngine.MaxImageDimension) - 1L)
        ' The page's longer side sets the cap. The minimum of 1 avoids dividing by zero on an
        ' empty page size.
        Dim pixelsNeeded As Single = Math.Max(1.0F, Math.Max(pageBounds.Width, pageBounds.Height))
        ' Large pages get a smaller scale so the longer side fits under the cap. Small pages keep
        ' the 300 DPI scale.
        scale = Math.Min(scale, maximumDimension / pixelsNeeded)

        Dim result As Windows.Media.Ocr.OcrResult
        ' The bitmap is disposed as soon as recognition returns, because only the OCR result is
        ' needed after that.
        Using pageImage As Bitmap = pdfium.RenderPage(pageIndex, scale)
            result = Await RecognizeBitmapAsync(engine, pageImage)
        End Using

        Dim recognized As New List(Of OcrLineBox)()
        If result Is Nothing Then Return recognized
        For Each ocrLine In result.Lines
            Dim lineBox As New OcrLineBox()
            For Each ocrWord In ocrLine.Words
                ' A null word text is treated as empty. Words that are blank after trimming are
                ' dropped, and lines left with no words are dropped as well.
                Dim wordText As String = If(ocrWord.Text, "").Trim()
                If wordText.Length = 0 Then Continue For
                Dim bounds = ocrWord.BoundingRect
                ' Dividing the pixel rectangle by the scale turns it back into page-size units
                ' with the image's top-left origin. At scale 25/6, a word at x = 417 px maps to
                ' about x = 100.
                lineBox.Words.Add(New OcrWordBox() With {
                    .Text = wordText,
                    .Box = New RectangleF(CSng(bounds.X / scale), CSng(bounds.Y / scale),
                                          CSng(bounds.Width / scale), CSng(bounds.Height / scale))})
            Next
            If lineBox.Words.Count > 0 Then recognized.Add(lineBox)
        Next
        Return recognized
    End Function

End Class
