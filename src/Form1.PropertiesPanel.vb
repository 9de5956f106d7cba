' Inserts a blank page into the working PDF and drives the properties panel for the selected text,
' arrow, rectangle or line, or for the active drawing tool. A page insert copies a snapshot of the
' editable document page by page with iTextSharp's PdfCopy into a temp file, with an empty page
' placed at the insert position. ReplaceCurrentPdfAfterPageChange then swaps that file in, reopens
' the Pdfium renderer, rebuilds the editor model and viewer, and the undo history is cleared. Each
' text style handler passes the selected text's current values, with one value changed, to
' ApplyTextStyle, which updates the model and records an undo command. UpdatePropertiesPanel sets
' updatingProperties while it fills the controls, so the change handlers this triggers return
' without editing anything.
Option Explicit On
Option Infer On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports iTextSharp.text.pdf
Imports TorteNix.Ocr
Imports TorteNix.Processing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    Implements System.Windows.Forms.IMessageFilter

#Region "Tekstselectie- en eigenschapvariabelen"

#End Region

#Region "Klassenvariabelen"

    ' Blijft True zodra de structuur van het document gewijzigd is.

    ' Huidig geselecteerde lijn op de actieve pagina.

    ' Huidig geselecteerde vrije pijl op de actieve pagina.

    ' Huidig geselecteerde rechthoek op de actieve pagina.


    ' Huidige pagina-index.

    ' Beheert undo/redo-geschiedenis en samengevoegde geschiedenisgroepen.

    ' Onthoudt de instellingen die worden gebruikt bij het tekenen van een nieuwe lijn.

    ' Onthoudt de instellingen voor een nieuwe vrije pijl.

    ' Voorkomt property-events tijdens interne UI-updates.

    ' Onthoudt de instellingen voor een nieuwe rechthoek.

    ' Huidig geselecteerd tekstobject op de actieve pagina.

    ' Huidige editor-werktuig.

#End Region

#Region "Besturingselementen"

#End Region

#Region "Pagina manipulaties"

    ''' <summary>
    ''' insertIndex is zero-based and is not clamped, so callers must pass a value from 0 to the
    ''' page count. PDF pages 1..insertIndex come before the blank page. For example, insertIndex 2
    ''' in a 5-page document copies pages 1 and 2, adds the blank page, then copies pages 3 to 5, so
    ''' the new page ends up at editor index 2.
    ''' </summary>
    Private Sub InsertBlankPageInternal(insertIndex As Integer, referencePageIndex As Integer)
        Dim sourcePath As String = Nothing
        ' A new GUID in "N" format (32 hex digits, no hyphens) gives each call its own output file
        ' in the session folder.
        Dim tempPath As String = Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_insert_blank_" & Guid.NewGuid().ToString("N") & ".pdf")

        ' These are declared outside the Try so the Finally block can close whatever was opened
        ' before an exception.
        Dim reader As PdfReader = Nothing
        Dim outputStream As FileStream = Nothing
        Dim outputDoc As iTextSharp.text.Document = Nothing
        Dim outputCopy As PdfCopy = Nothing

        Try
            ' The snapshot belongs to this method: it is read here and deleted in the Finally
            ' block on every exit path.
            sourcePath = CreateEditableDocumentSnapshot()
            reader = New PdfReader(sourcePath)

            ' De nieuwe lege pagina neemt het formaat en de oriëntatie van de gekozen referentie pagina over.
            referencePageIndex = Math.Max(0, Math.Min(referencePageIndex, reader.NumberOfPages - 1))

            ' De editor gebruikt nul-gebaseerde indexen, iTextSharp één-gebaseerde.
            Dim referencePageNumber As Integer = referencePageIndex + 1
            ' GetPageSize returns the unrotated page box, so the rotation is read separately and
            ' passed with it to reproduce the reference page's orientation.
            Dim sourceSize As iTextSharp.text.Rectangle = reader.GetPageSize(referencePageNumber)
            Dim sourceRotation As Integer = reader.GetPageRotation(referencePageNumber)

            outputStream = New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
            outputDoc = New iTextSharp.text.Document()
            ' PdfCopy must be attached to the document before Open, and the document must be open
            ' before any page is added.
            outputCopy = New PdfCopy(outputDoc, outputStream)
            outputDoc.Open()

            ' Kopieer de bestaande pagina's tot vóór de invoeg positie.
            For i As Integer = 1 To insertIndex
                ' GetImportedPage takes one-based numbers. When insertIndex is 0 this loop runs
                ' zero times and the blank page becomes the first page.
                outputCopy.AddPage(outputCopy.GetImportedPage(reader, i))
            Next

            ' Voeg de nieuwe lege pagina op de gewenste plek in.
            outputCopy.AddPage(sourceSize, sourceRotation)

            ' Kopieer de resterende bestaande pagina's.
            For i As Integer = insertIndex + 1 To reader.NumberOfPages
                ' When insertIndex equals the page count this loop runs zero times and the blank
                ' page becomes the last page.
                outputCopy.AddPage(outputCopy.GetImportedPage(reader, i))
            Next

            ' Closing the document finishes writing the PDF, so this must happen before the file
            ' is reopened. Each variable is set to Nothing so the Finally block does not close it
            ' a second time.
            outputDoc.Close()
            outputDoc = Nothing
            outputCopy = Nothing
            outputStream.Close()
            outputStream = Nothing
            reader.Close()
            reader = Nothing

            ' The new page's index is passed as the page to show, so the viewer lands on the
            ' inserted page.
            ReplaceCurrentPdfAfterPageChange(tempPath, insertIndex)
            ' Recorded commands hold page indexes of the old page order, and every page from
            ' insertIndex onward has shifted by one, so the history is dropped.
            If undoRedoManager IsNot Nothing Then undoRedoManager.Clear()
        Finally
            ' Only objects still referenced here were left open by an exception. Each close has
            ' its own empty Catch so a failing close neither hides the original exception nor
            ' skips the remaining cleanup.
            If outputDoc IsNot Nothing Then
                Try
                    outputDoc.Close()
                Catch
                End Try
            End If

            If outputStream IsNot Nothing Then
                Try
                    outputStream.Close()
                Catch
                End Try
            End If

            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If

            ' The temp output is removed on every exit path, and a failed delete is ignored.
            If File.Exists(tempPath) Then
                Try
                    File.Delete(tempPath)
                Catch
                End Try
            End If

            If Not String.IsNullOrWhiteSpace(sourcePath) AndAlso File.Exists(sourcePath) Then
                Try
                    File.Delete(sourcePath)
                Catch
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Swaps the editor over to a rebuilt PDF after a structural page change and marks the document
    ''' modified. It throws FileNotFoundException if the path is empty or missing, before anything
    ''' has been unloaded.
    ''' </summary>
    Private Sub ReplaceCurrentPdfAfterPageChange(newPdfPath As String, pageToShow As Integer)
        If String.IsNullOrWhiteSpace(newPdfPath) OrElse Not IO.File.Exists(newPdfPath) Then
            Throw New FileNotFoundException(Localization.Tr("The new PDF could not be found."), newPdfPath)
        End If

        ' The viewer engine is unloaded before the working path changes, so the viewer stops using
        ' the old document first.
        UnloadViewerEngine()
        SetWorkingPdf(newPdfPath)

        ' An existing renderer is reused; one is only created when none exists yet.
        If pdfRenderer Is Nothing Then
            pdfRenderer = New PdfiumRenderer()
        End If

        ' The renderer opens workingPdfPath as set by SetWorkingPdf, not newPdfPath directly. If
        ' this fails, the viewer has already been unloaded when the exception propagates.
        If Not pdfRenderer.Open(workingPdfPath) Then
            Throw New InvalidOperationException(Localization.Tr("The modified temporary PDF file could not be reopened."))
        End If

        ' The editor model is rebuilt from the renderer under the user's file path, then metadata
        ' stored in the working PDF is loaded into it.
        editorManager.NewDocument(currentFilePath, pdfRenderer)
        metadataStore.LoadFromPdf(workingPdfPath, editorManager)

        If continuousViewer IsNot Nothing Then
            continuousViewer.LoadDocument(pdfRenderer, editorManager)
        End If

        ' The requested page is clamped to the new page count; for example, pageToShow 7 with 5
        ' pages shows index 4. An empty document resets to 0 and skips the viewer refresh.
        Dim pageCount As Integer = editorManager.Document.Pages.Count
        If pageCount > 0 Then
            pageToShow = Math.Max(0, Math.Min(pageToShow, pageCount - 1))
            currentPageIndex = pageToShow

            If continuousViewer IsNot Nothing Then
                continuousViewer.RefreshAfterDocumentReload(pageToShow, Nothing)
            End If
        Else
            currentPageIndex = 0
        End If

        ' Every page change leaves the editor in the Select tool.
        SetEditorTool(Form1.EditorTool.Select, False)

        ' Both flags are set because the page structure changed even though no editor object did,
        ' and the title then reflects the unsaved state.
        structuralDocumentModified = True
        editorManager.Document.IsModified = True
        UpdateFormTitle()
    End Sub

#End Region

#Region "Panel Properties"


    ' Past geselecteerde tekststijl eigenschappen toe.
    Private Sub ApplyTextStyle(newFontFamily As String, newFontSize As Single, newTextColor As Color, newBold As Boolean, newItalic As Boolean, newUnderline As Boolean, newBorderEnabled As Boolean, newBorderColor As Color, newBorderWidth As Single)
        ' Returns during panel synchronisation, with no text selection, or before the managers
        ' exist, so programmatic control changes never create undo entries.
        If updatingProperties OrElse selectedText Is Nothing OrElse editorManager Is Nothing OrElse undoRedoManager Is Nothing Then
            Return
        End If

        ' The object is held in a local so the refresh callback below keeps pointing at this text
        ' even if the selection changes later.
        Dim tekstO As TextObject = selectedText
        Dim oldFontFamily As String = tekstO.FontFamily
        Dim oldFontSize As Single = tekstO.FontSize
        Dim oldTextColor As Color = tekstO.TextColor
        Dim oldBold As Boolean = tekstO.Bold
        Dim oldItalic As Boolean = tekstO.Italic
        Dim oldUnderline As Boolean = tekstO.Underline
        Dim oldBorderEnabled As Boolean = tekstO.BorderEnabled
        Dim oldBorderColor As Color = tekstO.BorderColor
        Dim oldBorderWidth As Single = tekstO.BorderWidth

        ' A call that changes nothing returns without pushing an empty undo step. Sizes and widths
        ' count as equal within 0.001, and colors are compared by ARGB value, so a named color and
        ' an identical ARGB color match.
        If String.Equals(oldFontFamily, newFontFamily, StringComparison.Ordinal) AndAlso
           Math.Abs(oldFontSize - newFontSize) <= 0.001F AndAlso
           oldTextColor.ToArgb() = newTextColor.ToArgb() AndAlso
           oldBold = newBold AndAlso
           oldItalic = newItalic AndAlso
           oldUnderline = newUnderline AndAlso
           oldBorderEnabled = newBorderEnabled AndAlso
           oldBorderColor.ToArgb() = newBorderColor.ToArgb() AndAlso
           Math.Abs(oldBorderWidth - newBorderWidth) <= 0.001F Then
            Return
        End If

        ' Eerst het model actualiseren.
        tekstO.FontFamily = newFontFamily
        tekstO.FontSize = newFontSize
        tekstO.TextColor = newTextColor
        tekstO.Bold = newBold
        tekstO.Italic = newItalic
        tekstO.Underline = newUnderline
        tekstO.BorderEnabled = newBorderEnabled
        tekstO.BorderColor = newBorderColor
        tekstO.BorderWidth = newBorderWidth

        Dim command As New EditTextStyleCommand(
            editorManager,
            tekstO.Id,
            tekstO.PageIndex,
            oldFontFamily,
            oldFontSize,
            oldTextColor,
            oldBold,
            oldItalic,
            oldUnderline,
            oldBorderEnabled,
            oldBorderColor,
            oldBorderWidth,
            newFontFamily,
            newFontSize,
            newTextColor,
            newBold,
            newItalic,
            newUnderline,
            newBorderEnabled,
            newBorderColor,
            newBorderWidth,
            Sub()
                ' This callback refreshes the page that holds this text, followed by the panel, so
                ' undo and redo keep the display in step with the model.
                continuousViewer.RefreshEditorObjects(tekstO.PageIndex)
                UpdatePropertiesPanel()
            End Sub
        )

        undoRedoManager.Push(command)

        If editorManager.Document IsNot Nothing Then
            editorManager.Document.IsModified = True
        End If

        ' Only the page that holds the text is redrawn.
        continuousViewer.RefreshEditorObjects(tekstO.PageIndex)
    End Sub


    ' Schakelt onderstreping van de geselecteerde tekst aan/uit.
    Private Sub chkUnderline_CheckedChanged(sender As Object, e As EventArgs) Handles chkUnderline.CheckedChanged
        ' Each style handler copies every current value of the selected text and replaces only its
        ' own field, so ApplyTextStyle always receives a complete style.
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        ApplyTextStyle(
            selectedText.FontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            selectedText.Bold,
            selectedText.Italic,
            chkUnderline.Checked,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )
    End Sub


    ' Schakelt vette tekst voor de geselecteerde tekst aan/uit.
    Private Sub chkBold_CheckedChanged(sender As Object, e As EventArgs) Handles chkBold.CheckedChanged
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        ApplyTextStyle(
            selectedText.FontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            chkBold.Checked,
            selectedText.Italic,
            selectedText.Underline,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )
    End Sub


    ' Schakelt cursieve tekst voor de geselecteerde tekst aan/uit.
    Private Sub chkItalic_CheckedChanged(sender As Object, e As EventArgs) Handles chkItalic.CheckedChanged
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        ApplyTextStyle(
            selectedText.FontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            selectedText.Bold,
            chkItalic.Checked,
            selectedText.Underline,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )
    End Sub


    ' Schakelt tekstrand aan/uit.
    Private Sub chkTextBorder_CheckedChanged(sender As Object, e As EventArgs) Handles chkTextBorder.CheckedChanged
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        ApplyTextStyle(
            selectedText.FontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            selectedText.Bold,
            selectedText.Italic,
            selectedText.Underline,
            chkTextBorder.Checked,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )

        ' The border colour and width controls follow the checkbox, matching how
        ' UpdatePropertiesPanel enables them when it loads a selection.
        lblTextBorderColor.Enabled = chkTextBorder.Checked
        btnTextBorderColor.Enabled = chkTextBorder.Checked
        lblTextBorderWidth.Enabled = chkTextBorder.Checked
        nudTextBorderWidth.Enabled = chkTextBorder.Checked
    End Sub


    ' Opent een kleurkiezer en past de tekstkleur toe.
    Private Sub btnTextColor_Click(sender As Object, e As EventArgs) Handles btnTextColor.Click
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        ' The dialog starts at the current color with the custom color section open. Cancelling
        ' leaves the style unchanged, and Using disposes the dialog on both paths.
        Using dialog As New ColorDialog()
            dialog.Color = selectedText.TextColor
            dialog.FullOpen = True

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ApplyTextStyle(
                selectedText.FontFamily,
                selectedText.FontSize,
                dialog.Color,
                selectedText.Bold,
                selectedText.Italic,
                selectedText.Underline,
                selectedText.BorderEnabled,
                selectedText.BorderColor,
                selectedText.BorderWidth
            )
        End Using
    End Sub


    ' Opent een kleurkiezer en past de tekstrandkleur toe.
    Private Sub btnTextBorderColor_Click(sender As Object, e As EventArgs) Handles btnTextBorderColor.Click
        ' Border colour changes are ignored while the border is off; the button is also disabled
        ' in that state.
        If updatingProperties OrElse selectedText Is Nothing OrElse Not selectedText.BorderEnabled Then
            Return
        End If

        Using dialog As New ColorDialog()
            dialog.Color = selectedText.BorderColor
            dialog.FullOpen = True

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ApplyTextStyle(
                selectedText.FontFamily,
                selectedText.FontSize,
                selectedText.TextColor,
                selectedText.Bold,
                selectedText.Italic,
                selectedText.Underline,
                selectedText.BorderEnabled,
                dialog.Color,
                selectedText.BorderWidth
            )
        End Using
    End Sub


    ' Past de randbreedte van de geselecteerde tekst aan.
    Private Sub nudTextBorderWidth_ValueChanged(sender As Object, e As EventArgs) Handles nudTextBorderWidth.ValueChanged
        ' Width changes are ignored while the border is off, so a disabled border keeps its
        ' previous width.
        If updatingProperties OrElse selectedText Is Nothing OrElse Not selectedText.BorderEnabled Then
            Return
        End If

        ' The NumericUpDown value is a Decimal and is converted to Single to match the model.
        Dim newBorderWidth As Single = CSng(nudTextBorderWidth.Value)
        ApplyTextStyle(
            selectedText.FontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            selectedText.Bold,
            selectedText.Italic,
            selectedText.Underline,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            newBorderWidth
        )
    End Sub


    ''' <summary>
    ''' Fills the font list with the names of the installed font families and preselects "Segoe UI"
    ''' when it is installed; otherwise nothing is selected. Setting SelectedItem raises
    ''' SelectedIndexChanged, which applies a font only when a text is selected and the panel is not
    ''' being synchronised.
    ''' </summary>
    Private Sub LoadFontFamilies()
        cboFontFamily.Items.Clear()

        Using installedFonts As New Drawing.Text.InstalledFontCollection()
            For Each installedFamily As FontFamily In installedFonts.Families
                cboFontFamily.Items.Add(installedFamily.Name)
            Next
        End Using

        If cboFontFamily.Items.Contains("Segoe UI") Then
            cboFontFamily.SelectedItem = "Segoe UI"
        End If
    End Sub


    ' Past het lettertype van de geselecteerde tekst aan.
    Private Sub cboFontFamily_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFontFamily.SelectedIndexChanged
        If updatingProperties OrElse selectedText Is Nothing OrElse cboFontFamily.SelectedItem Is Nothing Then
            Return
        End If

        Dim newFontFamily As String = cboFontFamily.SelectedItem.ToString()
        ' An identical font name (compared ordinally, so case matters) returns early without
        ' calling ApplyTextStyle.
        If String.Equals(selectedText.FontFamily, newFontFamily, StringComparison.Ordinal) Then
            Return
        End If

        ApplyTextStyle(
            newFontFamily,
            selectedText.FontSize,
            selectedText.TextColor,
            selectedText.Bold,
            selectedText.Italic,
            selectedText.Underline,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )
    End Sub


    ' Past de lettergrootte van de geselecteerde tekst aan.
    Private Sub nudFontSize_ValueChanged(sender As Object, e As EventArgs) Handles nudFontSize.ValueChanged
        If updatingProperties OrElse selectedText Is Nothing Then
            Return
        End If

        Dim newFontSize As Single = CSng(nudFontSize.Value)
        ' Differences below 0.001 point are treated as no change.
        If Math.Abs(selectedText.FontSize - newFontSize) < 0.001F Then
            Return
        End If

        ApplyTextStyle(
            selectedText.FontFamily,
            newFontSize,
            selectedText.TextColor,
            selectedText.Bold,
            selectedText.Italic,
            selectedText.Underline,
            selectedText.BorderEnabled,
            selectedText.BorderColor,
            selectedText.BorderWidth
        )
    End Sub


    ''' <summary>
    ''' Rebuilds the panel for the current selection or tool. Every control group is hidden first,
    ''' then only the first matching case shows its group and calls its layout method.
    ''' </summary>
    Private Sub UpdatePropertiesPanel()
        ' Assigning Checked, Value or SelectedItem below raises change events. This flag makes
        ' those handlers return, so loading the panel never edits the model. The Finally block
        ' resets it even on an early return.
        updatingProperties = True

        Try
            pnlProperties.Visible = True
            pnlProperties.Height = Ui(52)

            ' Hiding everything first means each branch only has to show its own controls, and
            ' nothing from a previous selection stays visible.
            chkUnderline.Visible = False

            lblLineColor.Visible = False
            btnLineColor.Visible = False
            lblLineWidth.Visible = False
            nudLineWidth.Visible = False

            lblArrowHeadLength.Visible = False
            nudArrowHeadLength.Visible = False
            lblArrowHeadWidth.Visible = False
            nudArrowHeadWidth.Visible = False
            HideArrowHeadStyleControls()

            lblFillColor.Visible = False
            btnFillColor.Visible = False
            chkNoFill.Visible = False

            lblFillOpacity.Visible = False
            nudFillOpacity.Visible = False

            pnlPropertiesSeparator1.Visible = False
            pnlPropertiesSeparator2.Visible = False
            pnlPropertiesSeparator3.Visible = False
            pnlPropertiesSeparator4.Visible = False
            pnlPropertiesSeparator5.Visible = False

            lblFontFamily.Visible = False
            cboFontFamily.Visible = False
            lblFontSize.Visible = False
            nudFontSize.Visible = False
            chkBold.Visible = False
            chkItalic.Visible = False
            lblTextColor.Visible = False
            btnTextColor.Visible = False
            chkTextBorder.Visible = False
            lblTextBorderColor.Visible = False
            btnTextBorderColor.Visible = False
            lblTextBorderWidth.Visible = False
            nudTextBorderWidth.Visible = False

            lblPropertiesTitle.Text = Localization.Tr("Properties")
            lblPropertiesTitle.Left = 20
            lblPropertiesTitle.Top = 7
            lblPropertiesTitle.Visible = True

            ' Ink and markup properties take precedence. If either of them handles the panel, the
            ' remaining cases are skipped, but the Finally block still aligns the layout.
            If ShowInkProperties() Then
                Return
            End If

            If ShowMarkupProperties() Then
                Return
            End If

            ' The order of priority is selected text, arrow, rectangle and line, followed by the
            ' defaults of the Line, Arrow, Circle and Rectangle tools. When nothing matches, only
            ' the "Properties" title is shown.
            If selectedText IsNot Nothing Then
                lblPropertiesTitle.Text = Localization.Tr("Text")

                ' A font that is not in the installed list shows no selection instead of a wrong
                ' name.
                If cboFontFamily.Items.Contains(selectedText.FontFamily) Then
                    cboFontFamily.SelectedItem = selectedText.FontFamily
                Else
                    cboFontFamily.SelectedIndex = -1
                End If

                ' The value is limited to the control's Minimum and Maximum because setting Value
                ' outside that range throws. The model keeps its own size; only the displayed
                ' value is limited, and because of updatingProperties the change is not written
                ' back.
                nudFontSize.Value = ClampDecimal(CDec(selectedText.FontSize), nudFontSize.Minimum, nudFontSize.Maximum)
                chkBold.Checked = selectedText.Bold
                chkItalic.Checked = selectedText.Italic
                chkUnderline.Checked = selectedText.Underline
                btnTextColor.BackColor = selectedText.TextColor
                chkTextBorder.Checked = selectedText.BorderEnabled
                btnTextBorderColor.BackColor = selectedText.BorderColor
                nudTextBorderWidth.Value = ClampDecimal(CDec(selectedText.BorderWidth), nudTextBorderWidth.Minimum, nudTextBorderWidth.Maximum)

                lblFontFamily.Visible = True
                cboFontFamily.Visible = True
                lblFontSize.Visible = True
                nudFontSize.Visible = True
                chkBold.Visible = True
                chkItalic.Visible = True
                chkUnderline.Visible = True
                lblTextColor.Visible = True
                btnTextColor.Visible = True
                chkTextBorder.Visible = True
                lblTextBorderColor.Visible = True
                btnTextBorderColor.Visible = True
                lblTextBorderWidth.Visible = True
                nudTextBorderWidth.Visible = True

                ' The border colour and width stay visible but are disabled while the border is
                ' off, which matches the chkTextBorder handler.
                lblTextBorderColor.Enabled = selectedText.BorderEnabled
                btnTextBorderColor.Enabled = selectedText.BorderEnabled
                lblTextBorderWidth.Enabled = selectedText.BorderEnabled
                nudTextBorderWidth.Enabled = selectedText.BorderEnabled

                LayoutTextProperties()

            ElseIf selectedFreeArrow IsNot Nothing Then
                lblPropertiesTitle.Text = Localization.Tr("Arrow")
                btnLineColor.BackColor = selectedFreeArrow.LineColor

                nudLineWidth.Value = ClampDecimal(CDec(selectedFreeArrow.LineWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)
                nudArrowHeadLength.Value = ClampDecimal(CDec(selectedFreeArrow.HeadLength), nudArrowHeadLength.Minimum, nudArrowHeadLength.Maximum)
                nudArrowHeadWidth.Value = ClampDecimal(CDec(selectedFreeArrow.HeadWidth), nudArrowHeadWidth.Minimum, nudArrowHeadWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True
                lblArrowHeadLength.Visible = True
                nudArrowHeadLength.Visible = True
                lblArrowHeadWidth.Visible = True
                nudArrowHeadWidth.Visible = True

                LayoutArrowProperties()

            ElseIf selectedRectangle IsNot Nothing Then
                ' Ellipses and rectangles share one object type and one set of controls; only the
                ' title depends on IsEllipse.
                lblPropertiesTitle.Text = If(selectedRectangle.IsEllipse, Localization.Tr("Ellipse"), Localization.Tr("Rectangle"))
                btnLineColor.BackColor = selectedRectangle.LineColor

                nudLineWidth.Value = ClampDecimal(CDec(selectedRectangle.LineWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True

                btnFillColor.BackColor = selectedRectangle.FillColor

                ' The checkbox shows the inverse of FillEnabled. While fill is off, the fill
                ' colour and opacity are shown but disabled.
                chkNoFill.Checked = Not selectedRectangle.FillEnabled
                lblFillColor.Visible = True
                btnFillColor.Visible = True
                chkNoFill.Visible = True

                btnFillColor.Enabled = selectedRectangle.FillEnabled
                lblFillColor.Enabled = selectedRectangle.FillEnabled

                nudFillOpacity.Value = ClampDecimal(CDec(selectedRectangle.FillOpacity), nudFillOpacity.Minimum, nudFillOpacity.Maximum)

                lblFillOpacity.Visible = True
                nudFillOpacity.Visible = True
                lblFillOpacity.Enabled = selectedRectangle.FillEnabled
                nudFillOpacity.Enabled = selectedRectangle.FillEnabled

                LayoutRectangleProperties()

            ElseIf selectedLine IsNot Nothing Then
                lblPropertiesTitle.Text = Localization.Tr("Line")
                btnLineColor.BackColor = selectedLine.LineColor

                nudLineWidth.Value = ClampDecimal(CDec(selectedLine.LineWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True

                LayoutLineProperties()

            ElseIf currentEditorTool = EditorTool.Line Then
                lblPropertiesTitle.Text = Localization.Tr("Line")
                btnLineColor.BackColor = currentLineColor

                nudLineWidth.Value = ClampDecimal(CDec(currentLineWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True

                LayoutLineProperties()

            ElseIf currentEditorTool = EditorTool.Arrow Then
                lblPropertiesTitle.Text = Localization.Tr("Arrow")
                btnLineColor.BackColor = currentFreeArrowColor

                nudLineWidth.Value = ClampDecimal(CDec(currentFreeArrowWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)
                nudArrowHeadLength.Value = ClampDecimal(CDec(currentFreeArrowHeadLength), nudArrowHeadLength.Minimum, nudArrowHeadLength.Maximum)
                nudArrowHeadWidth.Value = ClampDecimal(CDec(currentFreeArrowHeadWidth), nudArrowHeadWidth.Minimum, nudArrowHeadWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True
                lblArrowHeadLength.Visible = True
                nudArrowHeadLength.Visible = True
                lblArrowHeadWidth.Visible = True
                nudArrowHeadWidth.Visible = True

                LayoutArrowProperties()

            ElseIf currentEditorTool = EditorTool.Circle Then
                ' The circle style is loaded again on each panel update. Its title uses
                ' Localization.Pick with an English and a Dutch text instead of Tr, and it shares
                ' the rectangle layout.
                Dim style As CircleStyle = CircleStyle.Load()

                lblPropertiesTitle.Text = Localization.Pick("Circle", "Cirkel")
                btnLineColor.BackColor = style.LineColorValue

                nudLineWidth.Value = ClampDecimal(CDec(style.LineWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True

                btnFillColor.BackColor = style.FillColorValue

                chkNoFill.Checked = Not style.FillEnabled
                lblFillColor.Visible = True
                btnFillColor.Visible = True
                chkNoFill.Visible = True

                btnFillColor.Enabled = style.FillEnabled
                lblFillColor.Enabled = style.FillEnabled

                nudFillOpacity.Value = ClampDecimal(CDec(style.FillOpacity), nudFillOpacity.Minimum, nudFillOpacity.Maximum)

                lblFillOpacity.Visible = True
                nudFillOpacity.Visible = True
                lblFillOpacity.Enabled = style.FillEnabled
                nudFillOpacity.Enabled = style.FillEnabled

                LayoutRectangleProperties()

            ElseIf currentEditorTool = EditorTool.Rectangle Then
                ' Same controls as a selected rectangle, filled from the current rectangle tool
                ' settings. currentShapeIsEllipse chooses only the title.
                lblPropertiesTitle.Text = If(currentShapeIsEllipse, Localization.Tr("Ellipse"), Localization.Tr("Rectangle"))
                btnLineColor.BackColor = currentRectangleColor

                nudLineWidth.Value = ClampDecimal(CDec(currentRectangleWidth), nudLineWidth.Minimum, nudLineWidth.Maximum)

                lblLineColor.Visible = True
                btnLineColor.Visible = True
                lblLineWidth.Visible = True
                nudLineWidth.Visible = True

                btnFillColor.BackColor = currentRectangleFillColor

                chkNoFill.Checked = Not currentRectangleFillEnabled
                lblFillColor.Visible = True
                btnFillColor.Visible = True
                chkNoFill.Visible = True

                btnFillColor.Enabled = currentRectangleFillEnabled
                lblFillColor.Enabled = currentRectangleFillEnabled

                nudFillOpacity.Value = ClampDecimal(CDec(currentRectangleFillOpacity), nudFillOpacity.Minimum, nudFillOpacity.Maximum)

                lblFillOpacity.Visible = True
                nudFillOpacity.Visible = True
                lblFillOpacity.Enabled = currentRectangleFillEnabled
                nudFillOpacity.Enabled = currentRectangleFillEnabled

                LayoutRectangleProperties()
            End If
        Finally
            ' Runs after every branch, including the ink and markup early returns, so handlers
            ' respond again and the title separator and vertical alignment match the controls that
            ' are now visible.
            updatingProperties = False
            AlignPropertiesTitleSeparator()
            AlignPropertiesVertically()
        End Try
    End Sub


#End Region

End Class
