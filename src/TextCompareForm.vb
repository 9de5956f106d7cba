' A dialog that compares the words of an old PDF, opened from a path, with a document already
' loaded in a renderer it is given. RunCompare runs when the form is shown and again whenever the
' case option changes. It extracts both word lists, diffs them through TextDiff and groups the
' steps into TextChange objects. BuildRedline then writes the coloured redline and records each
' change's character span, and FillList shows one row per change. Selecting a row highlights that
' span and hands the page and rectangles to the caller's callback, and ExportList writes the rows
' as CSV.
Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Vergelijkt de tekst van twee PDF's.
'''
''' Werkt compleet in-process: de tekst wordt rechtstreeks geëxtraheerd met
''' de PDFium-renderer van het programma (TextDiff). De wijzigingen komen in
''' een lijst aan de linker kant en worden in de rechter kant in rood
''' doorgehaald (verwijderd) / groen onderstreept (toegevoegd) getoond.
'''
''' De lijst kan worden opgeslagen als CSV voor Excel (met een codering die
''' in Excel goed werkt); zie ExportList.
''' </summary>
Public Class TextCompareForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Used as given and never disposed here; the old PDF, by contrast, is opened anew from
    ''' _oldPath on every comparison.
    ''' </summary>
    Private ReadOnly _newRenderer As PdfiumRenderer
    Private ReadOnly _oldPath As String
    ''' <summary>
    ''' Receives a zero-based page index and the rectangles to highlight for the selected change;
    ''' _clearDocument is called once when the form closes.
    ''' </summary>
    Private ReadOnly _showInDocument As Action(Of Integer, List(Of RectangleF))
    Private ReadOnly _clearDocument As Action

    ' Opbouw van het dialoogvenster.
    Private ReadOnly toolbar As New FlowLayoutPanel()
    ' Toolbar-knoppen.
    Private ReadOnly chkIgnoreCase As New CheckBox()
    Private ReadOnly btnPrevious As New Button()
    Private ReadOnly btnNext As New Button()
    Private ReadOnly btnExport As New Button()
    Private ReadOnly lblStatus As New Label()
    ' Lijst links, redline rechts.
    Private ReadOnly split As New SplitContainer()
    Private ReadOnly lstChanges As New ListView()
    Private ReadOnly rtbText As New RichTextBox()

    ''' <summary>
    ''' Replaced as a whole on each comparison; list items hold references to its entries in their
    ''' Tag, and BuildRedline fills in their TextStart and TextLength.
    ''' </summary>
    Private _changes As New List(Of TextChange)
    ' The redline's own fonts; the text box draws with them until its next Clear.
    Private redlineFonts As Font() = {}

    Public Sub New(newRenderer As PdfiumRenderer, newTitle As String, oldPdfPath As String,
                   showInDocument As Action(Of Integer, List(Of RectangleF)), clearDocument As Action,
                   Optional baseFont As Font = Nothing)
        ' Tekst in het venster (lijst, statuslijn, knoppen): het meegegeven lettertype.
        If baseFont IsNot Nothing Then Me.Font = baseFont
        _newRenderer = newRenderer
        _oldPath = oldPdfPath
        _showInDocument = showInDocument
        _clearDocument = clearDocument
        Text = Localization.Pick("Compare text: ", "Tekst vergelijken: ") & System.IO.Path.GetFileName(oldPdfPath) & "  →  " & newTitle
        StartPosition = FormStartPosition.CenterParent
        ShowIcon = False
        ShowInTaskbar = False
        BackColor = Color.White
        KeyPreview = True
        ' Minimum size is measured in font heights, e.g. a font height of 16 gives at least 640 by
        ' 320 pixels.
        MinimumSize = New Size(Font.Height * 40, Font.Height * 20)
        ' The window takes 60% by 70% of the working area of the screen under the mouse, e.g. 1920
        ' by 1040 gives 1152 by 728.
        Dim Gebied = Screen.FromPoint(System.Windows.Forms.Cursor.Position).WorkingArea
        Size = New Size(CInt(Gebied.Width * 0.6), CInt(Gebied.Height * 0.7))

        BuildLayout()

        ' Comparing waits for Shown because RunCompare does nothing until the window handle
        ' exists; KeyPreview lets the form see F3 and Escape before the focused control does.
        AddHandler Shown, Sub() RunCompare()
        AddHandler KeyDown, Sub(s, e)
                                ' Both statements after Then belong to the single-line If, so
                                ' Handled is only set when the key matched; F3 moves forward and
                                ' Shift+F3 moves back.
                                If e.KeyCode = Keys.F3 AndAlso Not e.Shift Then MoveSelection(1) : e.Handled = True
                                If e.KeyCode = Keys.F3 AndAlso e.Shift Then MoveSelection(-1) : e.Handled = True
                                If e.KeyCode = Keys.Escape Then Close()
                            End Sub
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' Errors from the caller's clear callback are swallowed so closing the dialog cannot fail
        ' on them.
        Try
            _clearDocument?.Invoke()
        Catch : End Try
    End Sub

    Private Sub BuildLayout()
        ' Marge-eenheid.
        Dim Marge As Integer = Math.Max(4, Font.Height \ 3)

        toolbar.Dock = DockStyle.Top
        toolbar.AutoSize = True
        toolbar.AutoSizeMode = AutoSizeMode.GrowAndShrink
        toolbar.WrapContents = True
        toolbar.Padding = New Padding(Marge * 2, Marge, Marge * 2, Marge)
        toolbar.BackColor = Color.FromArgb(243, 243, 243)

        chkIgnoreCase.Text = Localization.Pick("Ignore upper/lower case", "Hoofdletters negeren")
        chkIgnoreCase.AutoSize = True
        ' Toggling the option repeats the whole comparison, including reopening the old PDF and
        ' rebuilding list and redline.
        AddHandler chkIgnoreCase.CheckedChanged, Sub() RunCompare()
        btnPrevious.Text = "▲ " & Localization.Pick("Previous", "Vorige")
        btnNext.Text = "▼ " & Localization.Pick("Next", "Volgende")
        btnExport.Text = Localization.Pick("Save List...", "Lijst opslaan...")
        For Each Knop In {btnPrevious, btnNext, btnExport}
            Knop.AutoSize = True
            Knop.FlatStyle = FlatStyle.System
        Next
        AddHandler btnPrevious.Click, Sub() MoveSelection(-1)
        AddHandler btnNext.Click, Sub() MoveSelection(1)
        AddHandler btnExport.Click, Sub() ExportList()
        lblStatus.AutoSize = True
        lblStatus.ForeColor = Color.FromArgb(90, 90, 90)
        Dim lblUitleg = New Label() With {.AutoSize = True, .Text = Localization.Pick("red struck through = removed" & "     " & "green underlined = added", "rood doorgehaald = verwijderd" & "     " & "groen onderstreept = toegevoegd"), .ForeColor = Color.FromArgb(90, 90, 90)}
        toolbar.Controls.AddRange({btnPrevious, btnNext, chkIgnoreCase, btnExport, lblUitleg, lblStatus})
        ' Margins are set after AddRange so the explanation and status labels get the same spacing
        ' as the buttons.
        For Each ctl As Control In toolbar.Controls
            ctl.Margin = New Padding(0, Marge, Marge * 3, 0)
        Next

        lstChanges.Dock = DockStyle.Fill
        lstChanges.View = View.Details
        lstChanges.FullRowSelect = True
        lstChanges.HideSelection = False
        lstChanges.MultiSelect = False
        lstChanges.BorderStyle = BorderStyle.None
        ' Column widths are counted in widths of the digit 0, so they grow with the form's font.
        Dim BreedteVanCijfer As Integer = TextRenderer.MeasureText("0", Font).Width
        lstChanges.Columns.Add(Localization.Pick("Page", "Pagina"), BreedteVanCijfer * 7)
        lstChanges.Columns.Add(Localization.Pick("Change", "Wijziging"), BreedteVanCijfer * 12)
        lstChanges.Columns.Add(Localization.Pick("Old", "Oud"), BreedteVanCijfer * 22)
        lstChanges.Columns.Add(Localization.Pick("New", "Nieuw"), BreedteVanCijfer * 22)
        AddHandler lstChanges.SelectedIndexChanged, Sub() ShowSelectedChange()

        rtbText.Dock = DockStyle.Fill
        rtbText.ReadOnly = True
        rtbText.BackColor = Color.White
        rtbText.BorderStyle = BorderStyle.None
        rtbText.HideSelection = False
        rtbText.WordWrap = True
        rtbText.DetectUrls = False
        ' One point larger than the form font; BuildRedline derives its struck-through, underlined
        ' and header fonts from this one.
        rtbText.Font = New Font("Segoe UI", Font.SizeInPoints + 1)

        split.Dock = DockStyle.Fill
        split.Orientation = Orientation.Vertical
        split.Panel1.Controls.Add(lstChanges)
        split.Panel2.Controls.Add(rtbText)
        split.Panel2.Padding = New Padding(Marge * 2)

        Controls.Add(split)
        Controls.Add(toolbar)
        ' The splitter is placed on Load, when ClientSize reflects the size chosen in the
        ' constructor, giving 45% of the width to the list.
        AddHandler Load, Sub()
                             split.SplitterDistance = CInt(ClientSize.Width * 0.45)
                         End Sub
    End Sub

    ' ---------- Vergelijken ----------

    Private Sub RunCompare()
        If Not IsHandleCreated Then Return
        Cursor = Cursors.WaitCursor
        lblStatus.Text = Localization.Pick("Reading and comparing the text...", "Tekst inlezen en vergelijken...")
        ' Refresh paints the status text now, since extraction and diffing block the UI thread
        ' until they finish.
        lblStatus.Refresh()
        ' Opened for this run only and disposed in the Finally block, whether the comparison
        ' succeeds, returns early or throws.
        Dim oud As New PdfiumRenderer()
        Try
            If Not oud.Open(_oldPath) Then Throw New InvalidOperationException(Localization.Pick("The other PDF could not be opened.", "De andere PDF kon niet worden geopend."))
            Dim IgnoreerHoofdletters As Boolean = chkIgnoreCase.Checked
            Dim oudeWoorden = TextDiff.ExtractWords(oud, IgnoreerHoofdletters)
            Dim newWords = TextDiff.ExtractWords(_newRenderer, IgnoreerHoofdletters)
            ' Without words on either side nothing can be compared, so list and redline are
            ' emptied and the Finally block still runs.
            If oudeWoorden.Count = 0 OrElse newWords.Count = 0 Then
                ' Geen tekst = vergelijken niet mogelijk.
                _changes = New List(Of TextChange)()
                lstChanges.Items.Clear()
                rtbText.Clear()
                lblStatus.Text = Localization.Pick("One of the PDFs contains no text (a scan?). Run text recognition (OCR) first, or use the visual comparison.", "Een van de PDF's bevat geen tekst (een scan?). Laat eerst tekstherkenning (OCR) lopen, of gebruik de visuele vergelijking.")
                Return
            End If
            Dim steps = TextDiff.Compare(oudeWoorden, newWords)
            _changes = TextDiff.GroupChanges(steps, oudeWoorden, newWords)
            ' Must come after GroupChanges, because it writes the text offsets into the entries of
            ' _changes that ShowSelectedChange later reads.
            BuildRedline(steps, oudeWoorden, newWords)
            FillList()
            lblStatus.Text = If(_changes.Count = 0, Localization.Pick("The text is the same.", "De tekst is gelijk."), _changes.Count.ToString() & " " & Localization.Pick("changes", "wijzigingen"))
            ' Selecting the first row fires SelectedIndexChanged, which jumps to the first change
            ' in both the redline and the document.
            If lstChanges.Items.Count > 0 Then lstChanges.Items(0).Selected = True
        Catch ex As Exception
            lblStatus.Text = Localization.Pick("Error: ", "Fout: ") & ex.Message
        Finally
            Try : oud.Dispose() : Catch : End Try
            Cursor = Cursors.Default
        End Try
    End Sub

    ' ---------- Redline ----------

    Private Sub BuildRedline(steps As List(Of DiffStep), oldWords As List(Of DiffWord), newWords As List(Of DiffWord))
        ' Bij elke nieuwe pagina wordt een regel "— Pagina x —" ingevoegd.
        rtbText.SuspendLayout()
        ' The box is cleared before the previous fonts are disposed, so it never draws with a
        ' disposed font.
        rtbText.Clear()
        For Each f In redlineFonts
            f.Dispose()
        Next
        Dim BasisFont = rtbText.Font
        Dim VerwijderdFont As New Font(BasisFont, FontStyle.Strikeout)
        Dim nieuweFont As New Font(BasisFont, FontStyle.Underline)
        Dim paginanummerFont As New Font(BasisFont.FontFamily, BasisFont.SizeInPoints - 1, FontStyle.Bold)
        redlineFonts = {VerwijderdFont, nieuweFont, paginanummerFont}

        ' Consecutive words with the same operation are collected in buffer and appended as one
        ' styled run. changeIndex matches changes by position: the n-th run of non-Equal steps is
        ' taken as the n-th entry of _changes, and runs beyond its count are skipped.
        Dim buffer As New StringBuilder()
        Dim bufferOperatie = DiffOp.Equal
        Dim pageIndex As Integer = -1
        Dim changeIndex As Integer = -1
        Dim inWijziging As Boolean = False
        ' Appends the buffered run at the end of the text; an empty selection at the end makes
        ' AppendText use the colours and font set just before.
        Dim leegmaken As New Action(
            Sub()
                If buffer.Length = 0 Then Exit Sub
                rtbText.SelectionStart = rtbText.TextLength
                rtbText.SelectionLength = 0
                Select Case bufferOperatie
                    Case DiffOp.Delete
                        rtbText.SelectionColor = Color.FromArgb(200, 30, 30)
                        rtbText.SelectionBackColor = Color.FromArgb(255, 232, 232)
                        rtbText.SelectionFont = VerwijderdFont
                    Case DiffOp.Insert
                        rtbText.SelectionColor = Color.FromArgb(0, 130, 50)
                        rtbText.SelectionBackColor = Color.FromArgb(225, 248, 228)
                        rtbText.SelectionFont = nieuweFont
                    Case Else
                        rtbText.SelectionColor = Color.Black
                        rtbText.SelectionBackColor = Color.White
                        rtbText.SelectionFont = BasisFont
                End Select
                rtbText.AppendText(buffer.ToString())
                buffer.Clear()
            End Sub)
        ' Flushes first so buffered words land before the header; a blank line precedes every
        ' header but the first, and page index 2 is shown as Page 3.
        Dim markeerPagina As New Action(Of Integer)(
            Sub(page)
                leegmaken()
                rtbText.SelectionStart = rtbText.TextLength
                rtbText.SelectionColor = Color.FromArgb(120, 120, 120)
                rtbText.SelectionBackColor = Color.White
                rtbText.SelectionFont = paginanummerFont
                rtbText.AppendText(If(rtbText.TextLength > 0, Environment.NewLine & Environment.NewLine, "") & "— " & Localization.Pick("Page ", "Pagina ") & (page + 1).ToString() & " —" & Environment.NewLine)
            End Sub)

        For Each stap In steps
            ' Deleted words only exist in the old list; Equal and Insert steps take the word from
            ' the new list.
            Dim woord = If(stap.Op = DiffOp.Delete, oldWords(stap.OldIndex), newWords(stap.NewIndex))
            ' On entering a change the buffer is flushed so TextStart is the offset at which the
            ' change's text begins.
            If stap.Op <> DiffOp.Equal AndAlso Not inWijziging Then
                inWijziging = True
                changeIndex += 1
                leegmaken()
                If changeIndex < _changes.Count Then _changes(changeIndex).TextStart = rtbText.TextLength
            ElseIf stap.Op = DiffOp.Equal AndAlso inWijziging Then
                inWijziging = False
                leegmaken()
                If changeIndex < _changes.Count Then _changes(changeIndex).TextLength = rtbText.TextLength - _changes(changeIndex).TextStart
            End If
            ' Only Equal and Insert words move the page marker, so headers follow the new
            ' document's page numbering and deleted words never start a page.
            If stap.Op <> DiffOp.Delete AndAlso woord.PageIndex <> pageIndex Then
                pageIndex = woord.PageIndex
                markeerPagina(pageIndex)
            End If
            If stap.Op <> bufferOperatie Then
                leegmaken()
                bufferOperatie = stap.Op
            End If
            ' Every word is followed by one space; line breaks of the source are not kept.
            buffer.Append(woord.Text).Append(" "c)
        Next
        leegmaken()
        ' Closes a change that runs up to the last step, which the loop itself never leaves.
        If inWijziging AndAlso changeIndex >= 0 AndAlso changeIndex < _changes.Count Then _changes(changeIndex).TextLength = rtbText.TextLength - _changes(changeIndex).TextStart
        rtbText.SelectionStart = 0
        rtbText.SelectionLength = 0
        rtbText.ResumeLayout()
    End Sub

    Private Sub FillList()
        lstChanges.BeginUpdate()
        lstChanges.Items.Clear()
        For Each change In _changes
            Dim soort As String
            ' The kind follows from which sides have words: both is changed, only old is removed,
            ' otherwise added.
            If change.OldWords.Count > 0 AndAlso change.NewWords.Count > 0 Then
                soort = Localization.Pick("Changed", "Gewijzigd")
            ElseIf change.OldWords.Count > 0 Then
                soort = Localization.Pick("Removed", "Verwijderd")
            Else
                soort = Localization.Pick("Added", "Toegevoegd")
            End If
            ' The Tag keeps the TextChange for selection and export; the page column is one-based
            ' and stays empty when PageIndex is negative.
            Dim item = New ListViewItem(If(change.PageIndex >= 0, (change.PageIndex + 1).ToString(), "")) With {.Tag = change}
            item.SubItems.Add(soort)
            item.SubItems.Add(Shorten(change.OldText))
            item.SubItems.Add(Shorten(change.NewText))
            lstChanges.Items.Add(item)
        Next
        lstChanges.EndUpdate()
    End Sub

    Private Shared Function Shorten(value As String) As String
        ' Text over 120 characters is cut to 117 plus three dots, so a 200-character text becomes
        ' exactly 120.
        If value.Length <= 120 Then Return value
        Return value.Substring(0, 117) & "..."
    End Function

    ' ---------- Selectie ----------

    Private Sub ShowSelectedChange()
        If lstChanges.SelectedItems.Count = 0 Then Return
        Dim change = TryCast(lstChanges.SelectedItems(0).Tag, TextChange)
        If change Is Nothing Then Return
        ' A length of zero means no span was recorded for this change. Dropping one character
        ' leaves out the trailing space, so a span "foo bar " of 8 selects 7.
        If change.TextLength > 0 Then
            rtbText.SelectionStart = change.TextStart
            rtbText.SelectionLength = Math.Max(0, change.TextLength - 1)
            rtbText.ScrollToCaret()
        End If
        ' Errors from the caller's display callback are swallowed so they do not interrupt
        ' browsing the list.
        If change.PageIndex >= 0 AndAlso _showInDocument IsNot Nothing Then
            Try
                _showInDocument(change.PageIndex, change.HighlightRects())
            Catch
            End Try
        End If
    End Sub

    Private Sub MoveSelection(direction As Integer)
        If lstChanges.Items.Count = 0 Then Return
        ' Without a selection the start is -1, so Next selects row 0 and Previous is clamped to
        ' row 0; at either end the selection stays put rather than wrapping.
        Dim Index As Integer = (If(lstChanges.SelectedIndices.Count > 0, lstChanges.SelectedIndices(0), -1)) + direction
        Index = Math.Max(0, Math.Min(lstChanges.Items.Count - 1, Index))
        lstChanges.SelectedItems.Clear()
        ' Setting Selected fires SelectedIndexChanged, which runs ShowSelectedChange for the new
        ' row.
        lstChanges.Items(Index).Selected = True
        lstChanges.Items(Index).EnsureVisible()
    End Sub

    ' ---------- Exporteren ----------

    Private Sub ExportList()
        ' With no changes there is nothing to save, so no dialog is shown.
        If _changes.Count = 0 Then Return
        Using dlg As New SaveFileDialog()
            dlg.Title = btnExport.Text.Replace("...", "")
            dlg.Filter = Localization.Pick("CSV for Excel (*.csv)|*.csv", "CSV voor Excel (*.csv)|*.csv")
            dlg.DefaultExt = "csv"
            dlg.FileName = Localization.Pick("text changes", "tekstwijzigingen") & ".csv"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The current culture's list separator is used, e.g. a semicolon under Dutch settings,
            ' so Excel on the same machine splits the columns.
            Dim ScheidingsTeken As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            If String.IsNullOrEmpty(ScheidingsTeken) Then ScheidingsTeken = ";"
            ' Each field is wrapped in double quotes with inner quotes doubled and null written as
            ' empty, e.g. 12" becomes "12""".
            Dim Quote As Func(Of String, String) = Function(v As String) """" & (If(v, "")).Replace("""", """""") & """"
            Dim csv As New StringBuilder()
            csv.AppendLine(String.Join(ScheidingsTeken, {Quote(Localization.Pick("Page (new)", "Pagina (nieuw)")), Quote(Localization.Pick("Page (old)", "Pagina (oud)")), Quote(Localization.Pick("Change", "Wijziging")), Quote(Localization.Pick("Old", "Oud")), Quote(Localization.Pick("New", "Nieuw"))}))
            For Each item As ListViewItem In lstChanges.Items
                Dim change = CType(item.Tag, TextChange)
                ' Rows follow the list order; the kind comes from the list's second column, while
                ' Old and New are the full texts, not the shortened ones.
                csv.AppendLine(String.Join(ScheidingsTeken, {Quote(If(change.PageIndex >= 0, (change.PageIndex + 1).ToString(), "")), Quote(If(change.OldPageIndex >= 0, (change.OldPageIndex + 1).ToString(), "")), Quote(item.SubItems(1).Text), Quote(change.OldText), Quote(change.NewText)}))
            Next
            Try
                ' UTF-8 with a byte order mark lets Excel detect the encoding; an existing file is
                ' overwritten.
                System.IO.File.WriteAllText(dlg.FileName, csv.ToString(), New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True))
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                MessageBox.Show(Me, ex.Message, dlg.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

End Class
