''' <summary>De waarden van kop- en voettekst en paginanummers.</summary>
Public Class HeaderFooterSettings
    ''' <summary>
    ''' The six text slots (header and footer, each left, center and right) start as empty strings
    ''' rather than Nothing, so IsEmpty and Expand work on a fresh instance without null checks.
    ''' </summary>
    Public Property HeaderLeft As String = ""
    Public Property HeaderCenter As String = ""
    Public Property HeaderRight As String = ""
    Public Property FooterLeft As String = ""
    Public Property FooterCenter As String = ""
    Public Property FooterRight As String = ""
    ''' <summary>Tekstgrootte in pt.</summary>
    Public Property FontSize As Single = 9
    ''' <summary>Kleur als ARGB-getal (bewaarbaar).</summary>
    Public Property ColorArgb As Integer = Color.Black.ToArgb()
    ''' <summary>Afstand van paginarand tot tekst, in mm.</summary>
    Public Property MarginMm As Single = 10
    ''' <summary>Het nummer van de eerste pagina in het bereik.</summary>
    Public Property StartNumber As Integer = 1
    ''' <summary>Aantal cijfers voor paginanummers (0 = zoveel als nodig).</summary>
    Public Property Digits As Integer = 0
    ''' <summary>Geen tekst op de eerste pagina (het voorblad).</summary>
    Public Property SkipFirstPage As Boolean = False
    ''' <summary>Eerste pagina om tekst op te zetten.</summary>
    Public Property FromPage As Integer = 1
    ''' <summary>Laatste pagina om tekst op te zetten (0 = tot en met de laatste pagina).</summary>
    Public Property ToPage As Integer = 0

    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Joins all six slots and tests the result, so text made only of spaces in every slot
            ' still counts as empty. For example, " " in HeaderLeft and nothing elsewhere gives "
            ' ", which returns True. The form's Add button uses this to keep the dialog open.
            Return String.IsNullOrWhiteSpace(HeaderLeft & HeaderCenter & HeaderRight &
                                             FooterLeft & FooterCenter & FooterRight)
        End Get
    End Property

    ''' <summary>Vervangt de paginacodes in een tekst voor de juiste pagina. Codes:
    ''' &lt;&lt;p&gt;&gt; paginanummer, &lt;&lt;n&gt;&gt; aantal pagina's, &lt;&lt;d&gt;&gt; datum, &lt;&lt;f&gt;&gt; bestandsnaam.</summary>
    Public Function Expand(value As String, pageNumber As Integer, pageTotal As Integer,
                           fileName As String) As String
        ' Nothing and "" both give "", so callers always get a string back.
        If String.IsNullOrEmpty(value) Then Return ""
        ' When Digits is above zero, a custom format of that many zeros pads the number, capped at
        ' 12 zeros. For example, Digits 3 and page 7 give "007". A wider number is not cut: page
        ' 1234 with "000" gives "1234". Digits 0 or below uses the plain invariant form.
        Dim p As String = If(Digits > 0,
            pageNumber.ToString(New String("0"c, Math.Min(12, Digits)),
                Globalization.CultureInfo.InvariantCulture),
            pageNumber.ToString(Globalization.CultureInfo.InvariantCulture))
        ' The replacements run one after another, and <<f>> comes last, so a file name that
        ' contains code text is not expanded again. Replace matches exactly, so "<<P>>" stays as
        ' it is. The date is taken in the current culture's short date form at the moment Expand
        ' runs, and a Nothing file name becomes "".
        Return value.Replace("<<p>>", p).
                     Replace("<<n>>", pageTotal.ToString(Globalization.CultureInfo.InvariantCulture)).
                     Replace("<<d>>", DateTime.Now.ToString("d", Globalization.CultureInfo.CurrentCulture)).
                     Replace("<<f>>", If(fileName, ""))
    End Function
End Class

''' <summary>Waarden van kop- en voettekst en paginanummers instellen: een voorbeeld, en
''' codes en datum toevoegen met een knop.</summary>
Public Class HeaderFooterForm
    Inherits Form

    ''' <summary>
    ''' Each text box maps to one settings slot. The constructor fills the boxes from the settings
    ''' and ToSettings reads them back.
    ''' </summary>
    Private ReadOnly txtHL As New TextBox
    Private ReadOnly txtHC As New TextBox
    Private ReadOnly txtHR As New TextBox
    Private ReadOnly txtFL As New TextBox
    Private ReadOnly txtFC As New TextBox
    Private ReadOnly txtFR As New TextBox
    Private ReadOnly nudFontSize As New NumericUpDown
    Private ReadOnly btnColor As New Button
    Private ReadOnly nudMargin As New NumericUpDown
    Private ReadOnly nudStart As New NumericUpDown
    Private ReadOnly nudDigits As New NumericUpDown
    Private ReadOnly nudFrom As New NumericUpDown
    Private ReadOnly nudTo As New NumericUpDown
    Private ReadOnly chkSkipFirst As New CheckBox
    Private ReadOnly lblPreview As New Label
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button

    ''' <summary>
    ''' The chosen color is kept here because the button only displays it. ToSettings stores its
    ''' ARGB value.
    ''' </summary>
    Private _color As Color
    ''' <summary>Het laatst gebruikte veld, daar komen invoegcodes in.</summary>
    Private _lastBox As TextBox
    ''' <summary>
    ''' Never below 1. It is the upper bound for the From and To fields and the &lt;&lt;n&gt;&gt;
    ''' value in the preview.
    ''' </summary>
    Private ReadOnly _pageCount As Integer
    ''' <summary>
    ''' Passed unchanged to Expand, so &lt;&lt;f&gt;&gt; shows in the preview.
    ''' </summary>
    Private ReadOnly _fileName As String

    Public Sub New(settings As HeaderFooterSettings, pageCount As Integer, fileName As String,
                   Optional baseFont As Font = Nothing)
        ' The font is set before any measuring, so every size below follows it.
        If baseFont IsNot Nothing Then Font = baseFont
        ' A page count of zero or less becomes 1, which keeps the From and To ranges (1 to
        ' _pageCount) valid.
        _pageCount = Math.Max(1, pageCount)
        _fileName = fileName
        _color = Color.FromArgb(settings.ColorArgb)

        Text = Localization.Pick("Header, Footer and Page Numbers", "Kop- en voettekst en paginanummers")
        ' The padding follows the font height with a floor of 4. For example, height 15 gives 5
        ' and height 9 gives 4. Text boxes are 11 font heights wide, so height 15 gives 165.
        Dim smallPad As Integer = Math.Max(4, Font.Height \ 3)
        Dim boxWidth As Integer = Font.Height * 11
        ' Number fields are as wide as "00000" in this font plus eight paddings.
        Dim ctrlWidth As Integer = TextRenderer.MeasureText("00000", Font).Width + smallPad * 8
        DialogStyle.SetupDialogWindow(Me)

        ' Texts are filled in before the handlers are attached in the loop below, so loading them
        ' triggers no preview. The single explicit UpdatePreview at the end shows the first
        ' result.
        txtHL.Text = settings.HeaderLeft
        txtHC.Text = settings.HeaderCenter
        txtHR.Text = settings.HeaderRight
        txtFL.Text = settings.FooterLeft
        txtFC.Text = settings.FooterCenter
        txtFR.Text = settings.FooterRight

        ' ----- tekstvakken -----
        For Each tbx As TextBox In {txtHL, txtHC, txtHR, txtFL, txtFC, txtFR}
            tbx.Width = boxWidth
            ' A VB For Each variable is new on each pass, so each handler records its own box.
            ' Entering a box makes it the target for the code buttons, which still holds after
            ' focus moves to a button.
            AddHandler tbx.Enter, Sub() _lastBox = tbx
            AddHandler tbx.TextChanged, Sub() UpdatePreview()
        Next
        txtHC.TextAlign = HorizontalAlignment.Center
        txtFC.TextAlign = HorizontalAlignment.Center
        txtHR.TextAlign = HorizontalAlignment.Right
        txtFR.TextAlign = HorizontalAlignment.Right
        ' Default target for inserted codes until the user enters another box.
        _lastBox = txtFC

        ' ----- getallen -----
        DialogStyle.SetupNumber(nudFontSize, 5, 36, 0.5D, 1, settings.FontSize)
        DialogStyle.SetupNumber(nudMargin, 2, 60, 1, 0, settings.MarginMm)
        DialogStyle.SetupNumber(nudStart, 0, 99999999, 1, 0, settings.StartNumber)
        DialogStyle.SetupNumber(nudDigits, 0, 12, 1, 0, settings.Digits)
        ' Clamps the start page to 1.._pageCount. With 5 pages, FromPage 8 gives 5 and FromPage 0
        ' gives 1.
        Dim fromValue As Integer = Math.Max(1, Math.Min(_pageCount, settings.FromPage))
        ' A ToPage of 0 or less means the last page. Otherwise it is clamped to the page count and
        ' kept at or above fromValue. With 5 pages and From 3, ToPage 2 gives 3 and ToPage 9 gives
        ' 5. Both values then fit the field ranges set below.
        Dim toValue As Integer = If(settings.ToPage <= 0, _pageCount,
                                    Math.Max(fromValue, Math.Min(_pageCount, settings.ToPage)))
        DialogStyle.SetupNumber(nudFrom, 1, _pageCount, 1, 0, fromValue)
        DialogStyle.SetupNumber(nudTo, 1, _pageCount, 1, 0, toValue)
        ' All number fields get the same width. Their handlers are attached only after the values
        ' are set, so loading does not refresh the preview.
        For Each nud As NumericUpDown In {nudFontSize, nudMargin, nudStart, nudDigits, nudFrom, nudTo}
            nud.Width = ctrlWidth
            AddHandler nud.ValueChanged, Sub() UpdatePreview()
        Next

        chkSkipFirst.Text = Localization.Pick("Not on the first page (cover)",
                                              "Niet op de eerste pagina (voorblad)")
        chkSkipFirst.AutoSize = True
        ' Checked is set before the handler is attached, for the same reason as the texts.
        chkSkipFirst.Checked = settings.SkipFirstPage
        AddHandler chkSkipFirst.CheckedChanged, Sub() UpdatePreview()

        btnColor.Size = New Size(Font.Height * 3, Font.Height + smallPad * 2)
        btnColor.FlatStyle = FlatStyle.Flat
        btnColor.BackColor = _color
        AddHandler btnColor.Click,
            Sub()
                ' The dialog opens on the current color. Cancel leaves _color and the button
                ' unchanged. The preview text shows no color, so it is not refreshed.
                Using dlg As New ColorDialog With {.FullOpen = True, .Color = _color}
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        _color = dlg.Color
                        btnColor.BackColor = _color
                    End If
                End Using
            End Sub

        ' ----- invoer: resultaat en invoegcodes -----
        Dim linksBuitenTafel As TableLayoutPanel = DialogStyle.CreateFieldTable(4)
        ' Row 0 holds column headings in columns 1 to 3. Column 0 holds the row labels for the
        ' header and footer rows.
        linksBuitenTafel.Controls.Add(New Label With {.AutoSize = True, .Text = Localization.Pick("Left", "Links")}, 1, 0)
        linksBuitenTafel.Controls.Add(New Label With {.AutoSize = True, .Text = Localization.Pick("Center", "Midden")}, 2, 0)
        linksBuitenTafel.Controls.Add(New Label With {.AutoSize = True, .Text = Localization.Pick("Right", "Rechts")}, 3, 0)
        linksBuitenTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Header:", "Koptekst:"), smallPad), 0, 1)
        linksBuitenTafel.Controls.Add(txtHL, 1, 1)
        linksBuitenTafel.Controls.Add(txtHC, 2, 1)
        linksBuitenTafel.Controls.Add(txtHR, 3, 1)
        linksBuitenTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Footer:", "Voettekst:"), smallPad), 0, 2)
        linksBuitenTafel.Controls.Add(txtFL, 1, 2)
        linksBuitenTafel.Controls.Add(txtFC, 2, 2)
        linksBuitenTafel.Controls.Add(txtFR, 3, 2)
        DialogStyle.ApplyFieldMargins(linksBuitenTafel, smallPad)

        Dim codesPanel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = True,
                                                    .Margin = New Padding(0, 0, 0, smallPad * 2)}
        codesPanel.Controls.Add(New Label With {.AutoSize = True, .Text = Localization.Pick("Insert:", "Invoegen:"),
                                                .Margin = New Padding(0, smallPad + 2, smallPad, 0)})
        ' Each button inserts its literal code. These strings must match the ones Expand replaces,
        ' or they stay as plain text.
        codesPanel.Controls.Add(CodeButton(Localization.Pick("Page number", "Paginanummer"), "<<p>>"))
        codesPanel.Controls.Add(CodeButton(Localization.Pick("Page count", "Aantal pagina's"), "<<n>>"))
        codesPanel.Controls.Add(CodeButton(Localization.Pick("Date", "Datum"), "<<d>>"))
        codesPanel.Controls.Add(CodeButton(Localization.Pick("File name", "Bestandsnaam"), "<<f>>"))
        Dim voorbeeldknop As New Button With {
            .Text = Localization.Pick("""Page 1 of 9"" bottom center", """Pagina 1 van 9"" onder midden"),
            .AutoSize = True,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(smallPad * 4, 0, 0, 0)
        }
        AddHandler voorbeeldknop.Click,
            Sub()
                ' Replaces the whole center footer text instead of inserting. The TextChanged
                ' handler then refreshes the preview.
                txtFC.Text = Localization.Pick("Page <<p>> of <<n>>", "Pagina <<p>> van <<n>>")
            End Sub
        codesPanel.Controls.Add(voorbeeldknop)

        ' ----- opmaak en bereik -----
        Dim opmaakTafel As TableLayoutPanel = DialogStyle.CreateFieldTable(4)
        ' Row counter for the layout table, raised after each filled row.
        Dim opmaakRij As Integer = 0
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Text size (pt):"), smallPad), 0, opmaakRij)
        opmaakTafel.Controls.Add(nudFontSize, 1, opmaakRij)
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Color:"), smallPad), 2, opmaakRij)
        opmaakTafel.Controls.Add(btnColor, 3, opmaakRij)
        opmaakRij += 1
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Distance from edge (mm):",
                                                                          "Afstand tot rand (mm):"), smallPad), 0, opmaakRij)
        opmaakTafel.Controls.Add(nudMargin, 1, opmaakRij)
        opmaakRij += 1
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("First number:",
                                                                          "Begin bij nummer:"), smallPad), 0, opmaakRij)
        opmaakTafel.Controls.Add(nudStart, 1, opmaakRij)
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Digits (0 = as needed):",
                                                                          "Cijfers (0 = zoveel als nodig):"), smallPad), 2, opmaakRij)
        opmaakTafel.Controls.Add(nudDigits, 3, opmaakRij)
        opmaakRij += 1
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("From page:", "Van pagina:"), smallPad), 0, opmaakRij)
        opmaakTafel.Controls.Add(nudFrom, 1, opmaakRij)
        opmaakTafel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("To page:",
                                                                          "Tot en met pagina:"), smallPad), 2, opmaakRij)
        opmaakTafel.Controls.Add(nudTo, 3, opmaakRij)
        opmaakRij += 1
        ' The checkbox sits under the number fields and spans columns 1 to 3.
        opmaakTafel.Controls.Add(chkSkipFirst, 1, opmaakRij)
        opmaakTafel.SetColumnSpan(chkSkipFirst, 3)
        DialogStyle.ApplyFieldMargins(opmaakTafel, smallPad)

        lblPreview.AutoSize = True
        lblPreview.ForeColor = Color.FromArgb(90, 90, 90)
        lblPreview.Margin = New Padding(0, smallPad * 2, 0, 0)
        Dim hint As New Label With {.AutoSize = True, .ForeColor = Color.FromArgb(120, 120, 120),
                 .Text = Localization.Pick("Remove them again with Page > Remove Header and Footer.",
                                           "Weghalen kan met Pagina > Kop- en voettekst verwijderen."),
                 .Margin = New Padding(0, smallPad, 0, 0)}
        ' Stacks the sections top to bottom without wrapping.
        Dim content As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown,
                                                 .AutoSize = True, .WrapContents = False}
        content.Controls.Add(linksBuitenTafel)
        content.Controls.Add(codesPanel)
        content.Controls.Add(opmaakTafel)
        content.Controls.Add(lblPreview)
        content.Controls.Add(hint)

        btnAction.Text = Localization.Pick("Add", "Toevoegen")
        AddHandler btnAction.Click,
            Sub()
                ' Checks the current values through ToSettings. If every slot is blank, a message
                ' is shown and the dialog stays open with no DialogResult set.
                If ToSettings().IsEmpty Then
                    MessageBox.Show(Me, Localization.Pick("All boxes are empty.", "Alle vakken zijn leeg."),
                                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                ' The result is OK only when at least one slot has text. The caller can then read
                ' ToSettings.
                DialogResult = DialogResult.OK
                Close()
            End Sub
        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(content, smallPad),
                                            DialogStyle.CreateFooter(Me, btnAction, btnCancel, smallPad)))

        ' Enter runs the same checking click handler and Escape goes to btnCancel.
        AcceptButton = btnAction
        CancelButton = btnCancel
        ' Initial focus matches the default target in _lastBox.
        ActiveControl = txtFC
        ' First preview, once every control holds its starting value.
        UpdatePreview()
    End Sub

    Private Function CodeButton(caption As String, code As String) As Button
        Dim b As New Button With {.Text = caption, .AutoSize = True, .FlatStyle = FlatStyle.System,
                                  .Margin = New Padding(0, 0, 4, 0)}
        AddHandler b.Click,
            Sub()
                ' Falls back to the center footer if no box has been recorded.
                Dim tbx = If(_lastBox, txtFC)
                ' The current selection is replaced by the code. For example, "Page  of" with the
                ' caret at 5 and no selection becomes "Page <<p>> of", and the caret moves to 10.
                ' Setting Text raises TextChanged, which refreshes the preview.
                Dim pos As Integer = tbx.SelectionStart
                tbx.Text = tbx.Text.Substring(0, pos) & code & tbx.Text.Substring(pos + tbx.SelectionLength)
                tbx.SelectionStart = pos + code.Length
                ' Focus goes back to the box so typing continues after the inserted code.
                tbx.Focus()
            End Sub
        Return b
    End Function

    ''' <summary>Het resultaat van dit formulier.</summary>
    Public Function ToSettings() As HeaderFooterSettings
        ' Builds a new instance from the controls' current values on each call. UpdatePreview and
        ' the Add check call this too, so it must stay free of side effects.
        Return New HeaderFooterSettings With {
            .HeaderLeft = txtHL.Text,
            .HeaderCenter = txtHC.Text,
            .HeaderRight = txtHR.Text,
            .FooterLeft = txtFL.Text,
            .FooterCenter = txtFC.Text,
            .FooterRight = txtFR.Text,
            .FontSize = CSng(nudFontSize.Value),
            .ColorArgb = _color.ToArgb(),
            .MarginMm = CSng(nudMargin.Value),
            .StartNumber = CInt(nudStart.Value),
            .Digits = CInt(nudDigits.Value),
            .SkipFirstPage = chkSkipFirst.Checked,
            .FromPage = CInt(nudFrom.Value),
            .ToPage = CInt(nudTo.Value)
        }
    End Function

    ''' <summary>Toont hoe kop- en voettekst op de eerste pagina in het bereik eruitziet.</summary>
    Private Sub UpdatePreview()
        ' Reads the same values the caller would get.
        Dim s As HeaderFooterSettings = ToSettings()
        ' Preview page: the first page of the range, but at least page 2 when the first page is
        ' skipped. From 1 with skipping on gives 2, and From 3 gives 3.
        Dim p As Integer = Math.Max(s.FromPage, If(s.SkipFirstPage, 2, 1))
        ' If the preview page lies past the end of the range, no page gets text. For example, To 1
        ' with skipping on, or To set below From in the fields.
        If p > s.ToPage Then
            lblPreview.Text = Localization.Pick("No pages selected.", "Geen pagina's gekozen.")
            Return
        End If
        Dim skip As String = "   |   "
        ' Lists the non-blank slots, footer first and then header, joined with a bar.
        Dim tekst As String = String.Join(skip,
            {s.FooterLeft, s.FooterCenter, s.FooterRight, s.HeaderLeft, s.HeaderCenter, s.HeaderRight}.
            Where(Function(v) Not String.IsNullOrWhiteSpace(v)).
            Select(Function(v) s.Expand(v, s.StartNumber + p - s.FromPage, _pageCount, _fileName)))
        ' A dash stands in when every slot is blank.
        lblPreview.Text = Localization.Pick("Page ", "Pagina ") & p.ToString() & ": " &
                          If(tekst = "", "-", tekst)
    End Sub

End Class
