' Two modal dialogs are built entirely in code with the shared DialogStyle helpers. MeasureForm
' edits the text and style of a measurement. It works on a private clone and recomputes a live
' "Measured" readout on every change, and it writes to a real object only when the caller invokes
' ApplyTo after the dialog closes. In defaults mode it hides the text, description, readout and
' remember option. ScalePresetForm lets the user pick or type a drawing scale and unit, validates
' the scale on OK, and exposes the choices through read-only properties that the caller reads
' afterwards.
Imports System.Globalization


Public Class MeasureForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clone of the source that exists only to feed the readout; UpdateMeasured overwrites its
    ''' style and description on every change, so the caller's object stays untouched until ApplyTo.
    ''' </summary>
    Private ReadOnly _preview As MeasureObject
    Private ReadOnly txtText As New TextBox
    Private ReadOnly txtDescription As New TextBox
    Private ReadOnly lblMeasured As New Label
    Private ReadOnly btnColor As New Button
    Private ReadOnly nudLineWidth As New NumericUpDown
    Private ReadOnly nudFontSize As New NumericUpDown
    Private ReadOnly nudOpacity As New NumericUpDown
    Private ReadOnly nudArrowLength As New NumericUpDown
    Private ReadOnly nudArrowWidth As New NumericUpDown
    Private ReadOnly nudScale As New NumericUpDown
    Private ReadOnly cboUnit As New ComboBox
    Private ReadOnly nudDecimals As New NumericUpDown
    Private ReadOnly chkDefault As New CheckBox
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button

    ''' <summary>
    ''' Current line color, seeded from the source and changed only by the color button's dialog;
    ''' ApplyStyle copies it onto whichever object it is given.
    ''' </summary>
    Private _color As Color
    Private ReadOnly _editsDefaults As Boolean

    ''' <summary>
    ''' Always true in defaults mode, where the checkbox is never placed; otherwise it follows the
    ''' checkbox, so callers read it after the dialog returns.
    ''' </summary>
    Public ReadOnly Property UseAsDefault As Boolean
        Get
            Return _editsDefaults OrElse chkDefault.Checked
        End Get
    End Property

    ' Dit formulier werkt op een eigen kopie van het object. Pas alles toe op
    ' het origineel met ApplyTo.
    ' Als baseFont is opgegeven krijgt het formulier die letter.
    ' Standaardwaarden bewerken (editsDefaults): geen tekst, beschrijving en meettoets,
    ' en de kies-als-standaard-optie vervalt.
    Public Sub New(source As MeasureObject, Optional baseFont As Font = Nothing, Optional editsDefaults As Boolean = False)
        If baseFont IsNot Nothing Then Font = baseFont
        _editsDefaults = editsDefaults
        ' Cloning happens first so that nothing the dialog does, including the initial
        ' UpdateMeasured, can reach the source object.
        _preview = source.Clone()
        _color = source.LineColor

        ' Titles depend on the Kind string; any kind not matched below, including unknown ones,
        ' gets the length title.
        If editsDefaults Then
            Select Case source.Kind
                Case "Radius", "Diameter"
                    Text = Localization.Pick("Radius / Diameter Settings", "Instellingen straal / diameter")
                Case "Angle"
                    Text = Localization.Pick("Angle Settings", "Instellingen hoek")
                Case "Count"
                    Text = Localization.Pick("Count Settings", "Instellingen tellen")
                Case Else
                    Text = Localization.Pick("Length / Area Settings", "Instellingen lengte / oppervlakte")
            End Select
        Else
            Select Case source.Kind
                Case "Area"
                    Text = Localization.Pick("Area Measurement", "Oppervlaktemeting")
                Case "Radius"
                    Text = Localization.Pick("Radius", "Straal")
                Case "Diameter"
                    Text = Localization.Pick("Diameter", "Diameter")
                Case "Angle"
                    Text = Localization.Pick("Angle", "Hoek")
                Case "Count"
                    Text = Localization.Pick("Count", "Telling")
                Case Else
                    Text = Localization.Pick("Length Measurement", "Lengtemeting")
            End Select
        End If

        ' Nothing becomes an empty string so ApplyTo can Trim the box contents without a null
        ' check.
        txtText.Text = If(source.Text, "")
        txtDescription.Text = If(source.Description, "")
        AddHandler txtDescription.TextChanged, Sub() UpdateMeasured()

        ' The ValueChanged handlers are attached later in BuildLayout, so seeding these values
        ' here does not trigger UpdateMeasured before the layout exists.
        DialogStyle.SetupNumber(nudLineWidth, 0.1D, 10D, 0.25D, 2, source.LineWidth)
        DialogStyle.SetupNumber(nudFontSize, 3D, 96D, 1D, 1, source.FontSize)
        DialogStyle.SetupNumber(nudOpacity, 0D, 100D, 5D, 0, source.FillOpacity)
        DialogStyle.SetupNumber(nudArrowLength, 0D, 60D, 1D, 1, source.ArrowLength)
        DialogStyle.SetupNumber(nudArrowWidth, 0D, 30D, 0.5D, 1, source.ArrowWidth)
        DialogStyle.SetupNumber(nudScale, 0.001D, 100000D, 1D, 3, source.ScaleFactor)
        DialogStyle.SetupNumber(nudDecimals, 0D, 4D, 1D, 0, source.Decimals)

        cboUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cboUnit.Items.AddRange(MeasureUnits.AllUnits)
        ' A unit that is not in MeasureUnits.AllUnits falls back to "mm" instead of leaving the
        ' selection empty.
        cboUnit.SelectedItem = If(cboUnit.Items.Contains(source.Unit), source.Unit, "mm")

        ' The first flag shows fill opacity: for an area when editing, or for any kind that does
        ' not use four points in defaults mode, but never for counts. Arrows appear only for
        ' four-point kinds, and scale and unit are hidden for angles and counts; for example,
        ' editing a Count gives False, UsesFourPoints, False.
        BuildLayout(((source.IsArea AndAlso Not editsDefaults) OrElse (editsDefaults AndAlso Not source.UsesFourPoints)) AndAlso Not source.IsCount,
                    source.UsesFourPoints, Not source.IsAngle AndAlso Not source.IsCount)
        ' Fills the readout before the form is shown; in defaults mode this returns at once.
        UpdateMeasured()
    End Sub

    ''' <summary>
    ''' The caller applies the result to its own object, normally after an OK result; in defaults
    ''' mode text and description are left as they were and only the style is copied, and
    ''' UpdateBounds runs after the new style values are in place.
    ''' </summary>
    Public Sub ApplyTo(m As MeasureObject)
        If Not _editsDefaults Then
            m.Text = txtText.Text.Trim()
            m.Description = txtDescription.Text.Trim()
        End If
        ApplyStyle(m)
        m.UpdateBounds()
    End Sub

    ''' <summary>
    ''' Shared by ApplyTo and the preview so the readout uses exactly the values that will be
    ''' stored, with the same Decimal-to-Single and Decimal-to-Integer conversions.
    ''' </summary>
    Private Sub ApplyStyle(m As MeasureObject)
        m.LineColor = _color
        m.LineWidth = CSng(nudLineWidth.Value)
        m.FontSize = CSng(nudFontSize.Value)
        m.FillOpacity = CInt(nudOpacity.Value)
        m.ArrowLength = CSng(nudArrowLength.Value)
        m.ArrowWidth = CSng(nudArrowWidth.Value)
        m.ScaleFactor = CSng(nudScale.Value)
        m.Unit = CStr(cboUnit.SelectedItem)
        m.Decimals = CInt(nudDecimals.Value)
    End Sub

    ''' <summary>
    ''' Runs on every numeric change, on unit selection and on description edits; it is a no-op in
    ''' defaults mode because the readout label is not on the form there.
    ''' </summary>
    Private Sub UpdateMeasured()
        If _editsDefaults Then Return
        ApplyStyle(_preview)
        _preview.Description = txtDescription.Text.Trim()
        Dim extra As String = ""
        If _preview.IsArea AndAlso _preview.Points.Count > 0 Then
            ' Omtrek van het oppervlak: als lengte gemeten, met het eerste
            ' punt opnieuw aan het eind zodat de lijn gesloten is.
            Dim perimeter As New MeasureObject
            ' The perimeter is measured as a closed polyline: for points A, B and C the copy
            ' becomes A, B, C, A, so the length covers all three sides.
            perimeter.CopyFrom(_preview)
            perimeter.Kind = "Length"
            perimeter.Points.Add(perimeter.Points(0))
            extra = Localization.Pick("   (perimeter ", "   (omtrek ") & perimeter.MeasuredText() & ")"
        ElseIf _preview.IsCircle Then
            ' De cirkel is al gemeten; laat de andere maat ernaast zien.
            Dim other As MeasureObject = _preview.Clone()
            ' Radius and Diameter swap, so the label shows both values, such as the radius
            ' followed by the diameter in brackets.
            other.Kind = If(_preview.Kind = "Radius", "Diameter", "Radius")
            other.Text = ""
            extra = "   (" & other.MeasuredText() & ")"
        End If
        lblMeasured.Text = Localization.Tr("Measured: ") & _preview.MeasuredText() & extra
    End Sub

    ''' <summary>
    ''' All sizes derive from the form font, so a larger baseFont gives a larger dialog; gap is a
    ''' third of the font height with a floor of 4, for example 15 gives 5 and 9 gives 4.
    ''' </summary>
    Private Sub BuildLayout(isArea As Boolean, hasArrows As Boolean, hasScale As Boolean)
        Dim gap As Integer = Math.Max(4, Font.Height \ 3)
        Dim fieldWidth As Integer = TextRenderer.MeasureText(New String("x"c, 30), Font).Width
        Dim numWidth As Integer = TextRenderer.MeasureText("000000", Font).Width + gap * 8

        ' Layout is suspended while controls are added and resumed with a forced layout at the
        ' end.
        SuspendLayout()
        DialogStyle.SetupDialogWindow(Me)

        txtText.Width = fieldWidth
        txtDescription.Width = fieldWidth
        lblMeasured.AutoSize = True
        lblMeasured.ForeColor = Color.FromArgb(100, 100, 100)
        cboUnit.Width = numWidth
        ' Each numeric field is hooked here regardless of whether its row is shown, so hidden
        ' fields still keep their seeded values for ApplyStyle.
        For Each nud As NumericUpDown In {nudLineWidth, nudFontSize, nudOpacity, nudArrowLength,
                                           nudArrowWidth, nudScale, nudDecimals}
            nud.Width = numWidth
            AddHandler nud.ValueChanged, Sub() UpdateMeasured()
        Next
        AddHandler cboUnit.SelectedIndexChanged, Sub() UpdateMeasured()

        ' Kleurknop schaalt mee met de letter.
        btnColor.Size = New Size(Font.Height * 3, Font.Height + gap * 2)
        btnColor.FlatStyle = FlatStyle.Flat
        btnColor.BackColor = _color
        ' The color dialog opens on the current color; cancelling leaves _color and the button
        ' unchanged.
        AddHandler btnColor.Click, Sub()
                                       Using dlg As New ColorDialog() With {.FullOpen = True, .Color = _color}
                                           If dlg.ShowDialog(Me) = DialogResult.OK Then
                                               _color = dlg.Color
                                               btnColor.BackColor = _color
                                           End If
                                       End Using
                                   End Sub

        ' The label reflects the kind of object: counts first, then four-point kinds (radius and
        ' diameter), then everything else.
        chkDefault.Text = If(_preview.IsCount,
            Localization.Pick("Remember these settings for new counts", "Deze instellingen onthouden voor nieuwe tellingen"),
            If(hasArrows,
            Localization.Pick("Remember these settings for new radius and diameter dimensions", "Deze instellingen onthouden voor nieuwe straal- en diametermaten"),
            Localization.Pick("Remember these settings for new measurements", "Deze instellingen onthouden voor nieuwe metingen")))
        chkDefault.AutoSize = True
        ' The checkbox state persists across sessions under RememberMeasureStyle; it is checked
        ' unless "0" is stored, including on first use.
        chkDefault.Checked = AppSettings.GetString("RememberMeasureStyle", "1") <> "0"

        ' The four columns hold label, control, label, control; row advances only when a row is
        ' actually added, so hidden sections leave no empty rows.
        Dim grid As TableLayoutPanel = DialogStyle.CreateFieldTable(4)
        Dim row As Integer = 0
        If Not _editsDefaults Then
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Description:", "Omschrijving:"), gap), 0, row)
            grid.Controls.Add(txtDescription, 1, row)
            grid.SetColumnSpan(txtDescription, 3)
            row += 1
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Text:"), gap), 0, row)
            grid.Controls.Add(txtText, 1, row)
            grid.SetColumnSpan(txtText, 3)
            row += 1
            grid.Controls.Add(lblMeasured, 1, row)
            grid.SetColumnSpan(lblMeasured, 3)
            row += 1
        End If
        grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Color:"), gap), 0, row)
        grid.Controls.Add(btnColor, 1, row)
        grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Line width (pt):"), gap), 2, row)
        grid.Controls.Add(nudLineWidth, 3, row)
        row += 1
        grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Text size (pt):"), gap), 0, row)
        grid.Controls.Add(nudFontSize, 1, row)
        If isArea Then
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Fill opacity (%):", "Dekking vulling (%):"), gap), 2, row)
            grid.Controls.Add(nudOpacity, 3, row)
        End If
        ' The font-size row is always added, so row advances even when the opacity pair is
        ' omitted.
        row += 1
        If hasArrows Then
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Arrow length (pt):"), gap), 0, row)
            grid.Controls.Add(nudArrowLength, 1, row)
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Arrow width (pt):"), gap), 2, row)
            grid.Controls.Add(nudArrowWidth, 3, row)
            row += 1
        End If
        ' The scale row is built even when it is not placed, but nudScale keeps its value either
        ' way and ApplyStyle still writes it.
        Dim scaleRow As New FlowLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Margin = Padding.Empty}
        scaleRow.Controls.Add(New Label() With {.Text = "1 :", .AutoSize = True, .Margin = New Padding(0, gap, gap, 0)})
        scaleRow.Controls.Add(nudScale)
        If hasScale Then
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Scale:"), gap), 0, row)
            grid.Controls.Add(scaleRow, 1, row)
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Unit:"), gap), 2, row)
            grid.Controls.Add(cboUnit, 3, row)
            row += 1
        End If
        If Not _preview.IsCount Then
            grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Decimals:"), gap), 0, row)
            grid.Controls.Add(nudDecimals, 1, row)
            row += 1
        End If
        If Not _editsDefaults Then
            grid.Controls.Add(chkDefault, 1, row)
            grid.SetColumnSpan(chkDefault, 3)
        End If
        DialogStyle.ApplyFieldMargins(grid, gap)

        btnAction.Text = "OK"
        AddHandler btnAction.Click, Sub() AcceptDialog()

        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(grid, gap), DialogStyle.CreateFooter(Me, btnAction, btnCancel, gap)))
        AcceptButton = btnAction
        CancelButton = btnCancel
        ' Focus starts on the first visible field, because the description box is absent in
        ' defaults mode.
        ActiveControl = If(_editsDefaults, CType(nudLineWidth, Control), txtDescription)
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The checkbox state is stored only in normal mode, since the checkbox is not on the form in
    ''' defaults mode.
    ''' </summary>
    Private Sub AcceptDialog()
        If Not _editsDefaults Then
            AppSettings.SetString("RememberMeasureStyle", If(chkDefault.Checked, "1", "0"))
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class

Public Class ScalePresetForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shown in the drop-down as "1:n" with invariant digits, while the user may still type any
    ''' other value.
    ''' </summary>
    Private Shared ReadOnly Presets() As Integer = {1, 2, 5, 10, 20, 25, 50, 100, 200, 250, 500,
                                                    1000, 2000, 2500, 5000, 10000}

    Private ReadOnly cboScale As New ComboBox
    Private ReadOnly cboUnit As New ComboBox
    Private ReadOnly rbThisPage As New RadioButton
    Private ReadOnly rbAllPages As New RadioButton
    Private ReadOnly chkApplyExisting As New CheckBox
    Private ReadOnly btnAction As New Button
    Private ReadOnly btnCancel As New Button
    ''' <summary>
    ''' Fixed at construction; the page radio buttons are placed only when this is true.
    ''' </summary>
    Private ReadOnly _multiplePages As Boolean

    ''' <summary>
    ''' Parses the combo text on every read and yields 0 when it is invalid; after an OK result the
    ''' OK handler has already made sure the text parses.
    ''' </summary>
    Public ReadOnly Property ScaleFactor As Single
        Get
            Dim value As Single = 0
            TryParseScale(cboScale.Text, value)
            Return value
        End Get
    End Property

    Public ReadOnly Property SelectedUnit As String
        Get
            Return CStr(cboUnit.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property AllPages As Boolean
        Get
            ' With a single page this is False even if rbAllPages were checked.
            Return _multiplePages AndAlso rbAllPages.Checked
        End Get
    End Property

    Public ReadOnly Property ApplyToExisting As Boolean
        Get
            Return chkApplyExisting.Checked
        End Get
    End Property

    ' Aanvaardt "1:50", "1 : 50" of simpelweg "50" en geeft het getal na de
    ' dubbele punt terug.
    Private Shared Function TryParseScale(text As String, ByRef value As Single) As Boolean
        ' Spaces are removed and everything up to the first colon is dropped, so "1 : 50" gives
        ' "50". The current culture is tried before the invariant one; under a comma-decimal
        ' culture "2,5" parses there and "2.5" falls through to invariant, both giving 2.5. Only
        ' values above 0 and up to 1,000,000 are accepted.
        Dim t As String = If(text, "").Replace(" ", "")
        Dim colon As Integer = t.IndexOf(":"c)
        If colon >= 0 Then t = t.Substring(colon + 1)
        Dim number As Double
        If (Double.TryParse(t, NumberStyles.Float, CultureInfo.CurrentCulture, number) OrElse
            Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, number)) AndAlso
            number > 0 AndAlso number <= 1000000 Then
            value = CSng(number)
            Return True
        End If
        value = 0
        Return False
    End Function

    Public Sub New(currentScale As Single, currentUnit As String, multiplePages As Boolean, Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Font = baseFont
        _multiplePages = multiplePages
        Text = Localization.Pick("Drawing Scale", "Tekeningschaal")
        Dim gap As Integer = Math.Max(4, Font.Height \ 3)
        DialogStyle.SetupDialogWindow(Me)

        cboScale.DropDownStyle = ComboBoxStyle.DropDown
        ' Wide enough for the longest preset text plus padding for the drop-down arrow.
        cboScale.Width = TextRenderer.MeasureText("1 : 100000", Font).Width + gap * 8
        For Each p As Integer In Presets
            cboScale.Items.Add("1:" & p.ToString(CultureInfo.InvariantCulture))
        Next
        ' The current scale is written in the current culture with up to three decimals, for
        ' example 12.5 as "1:12,5" under a comma culture, which TryParseScale reads back on its
        ' first attempt.
        cboScale.Text = "1:" & currentScale.ToString("0.###", CultureInfo.CurrentCulture)

        cboUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cboUnit.Items.AddRange(MeasureUnits.AllUnits)
        ' An unknown unit falls back to "mm", matching MeasureForm.
        cboUnit.SelectedItem = If(cboUnit.Items.Contains(currentUnit), currentUnit, "mm")
        cboUnit.Width = cboScale.Width

        ' This page is the default; the two radio buttons share the grid as their parent, so
        ' checking one clears the other.
        rbThisPage.Text = Localization.Pick("This page", "Deze pagina") : rbThisPage.AutoSize = True : rbThisPage.Checked = True
        rbAllPages.Text = Localization.Pick("All pages", "Alle pagina's") : rbAllPages.AutoSize = True
        ' Updating existing dimensions is on by default.
        chkApplyExisting.Text = Localization.Pick("Also update existing dimensions and measurements", "Ook bestaande maatlijnen en metingen aanpassen") : chkApplyExisting.AutoSize = True : chkApplyExisting.Checked = True
        Dim note As New Label() With {.AutoSize = True, .ForeColor = Color.FromArgb(100, 100, 100),
            .MaximumSize = New Size(cboScale.Width * 3, 0),
            .Text = Localization.Pick("Only correct if the PDF was made at real paper size " &
            "(for example exported from a CAD program at 1:1 paper). " &
            "Otherwise use Calibrate Scale.", "Klopt alleen als de PDF op ware papiergrootte is gemaakt " &
            "(bijvoorbeeld zo uit een CAD-programma geëxporteerd). Anders: Schaal kalibreren."), .Margin = New Padding(0, gap, 0, gap * 2)}

        Dim grid As TableLayoutPanel = DialogStyle.CreateFieldTable(2)
        Dim row As Integer = 0
        grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Scale:"), gap), 0, row)
        grid.Controls.Add(cboScale, 1, row)
        row += 1
        grid.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Unit:"), gap), 0, row)
        grid.Controls.Add(cboUnit, 1, row)
        row += 1
        If multiplePages Then
            grid.Controls.Add(rbThisPage, 1, row)
            row += 1
            grid.Controls.Add(rbAllPages, 1, row)
            row += 1
        End If
        grid.Controls.Add(chkApplyExisting, 1, row)
        row += 1
        ' The note spans both columns and wraps at three times the combo width.
        grid.Controls.Add(note, 0, row)
        grid.SetColumnSpan(note, 2)
        DialogStyle.ApplyFieldMargins(grid, gap)

        btnAction.Text = "OK"
        ' Invalid text keeps the dialog open and puts focus back on the scale box, so OK is
        ' returned only with a parsable scale.
        AddHandler btnAction.Click, Sub()
                                        Dim v As Single
                                        If Not TryParseScale(cboScale.Text, v) Then
                                            MessageBox.Show(Me, Localization.Pick("Type a scale like 1:100.", "Typ een schaal zoals 1:100."),
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            cboScale.Focus()
                                            Return
                                        End If
                                        DialogResult = DialogResult.OK
                                        Close()
                                    End Sub
        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(grid, gap), DialogStyle.CreateFooter(Me, btnAction, btnCancel, gap)))
        AcceptButton = btnAction
        CancelButton = btnCancel
        ActiveControl = cboScale
    End Sub

End Class
