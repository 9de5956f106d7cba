''' <summary>
''' Form for the style of a circle: outline and fill with color, width,
''' and opacity. Works on a <see cref="CircleStyle"/>; the caller decides where
''' the style will be saved.
''' </summary>
Partial Public Class CircleStyleForm

    ''' <summary>
    ''' Colors chosen in the picker are kept here because the color buttons hold no value of their
    ''' own; ApplyTo copies them into the style.
    ''' </summary>
    Private _lineColor As Color
    Private _fillColor As Color

    Public Sub New(ByVal source As CircleStyle, Optional ByVal baseFont As Font = Nothing, Optional ByVal title As String = Nothing)
        If baseFont IsNot Nothing Then
            Me.Font = baseFont
        End If
        ' The source is only read; writing values back is left to ApplyTo, on whatever style the
        ' caller chooses.
        _lineColor = source.LineColorValue
        _fillColor = source.FillColorValue

        ' A null or empty title gives the default title for new-circle settings.
        Text = If(String.IsNullOrEmpty(title), Localization.Pick("Circle Settings (new circles)", "Cirkelinstellingen (nieuwe cirkels)"), title)

        ' Line width runs from 0.1 to 20 pt in steps of 0.25; opacity runs from 0 to 100 percent
        ' in steps of 5.
        DialogStyle.SetupNumber(nudLineWidth, 0.1D, 20D, 0.25D, 2, source.LineWidth)
        DialogStyle.SetupNumber(nudOpacity, 0D, 100D, 5D, 0, source.FillOpacity)
        chkFill.Text = Localization.Pick("Fill", "Vullen")
        chkFill.AutoSize = True
        chkFill.Checked = source.FillEnabled

        BuildLayout()
    End Sub

    ''' <summary>
    ''' Applies the values from the form to a target style.
    ''' </summary>
    Public Sub ApplyTo(ByVal style As CircleStyle)
        ' Every CircleStyle field is overwritten, so the target takes the form's values
        ' completely, and nothing changes until this is called.
        style.LineColor = _lineColor.ToArgb()
        style.LineWidth = CSng(nudLineWidth.Value)
        style.FillEnabled = chkFill.Checked
        style.FillColor = _fillColor.ToArgb()
        style.FillOpacity = CInt(nudOpacity.Value)
    End Sub

    Private Sub SetupColorButton(ByVal button As Button, ByVal getColor As Func(Of Color), ByVal setColor As Action(Of Color), ByVal unit As Integer)
        ' Three font heights wide and one font height plus two spacing units high, so the swatch
        ' grows with the dialog font.
        button.Size = New Size(Font.Height * 3, Font.Height + unit * 2)
        button.FlatStyle = FlatStyle.Flat
        button.BackColor = getColor()
        ' The getter and setter closures let one handler serve both the line and fill color
        ' fields.
        AddHandler button.Click,
            Sub()
                Dim xDialog As New ColorDialog
                xDialog.FullOpen = True
                xDialog.Color = getColor()
                Using xDialog
                    ' Cancelling the picker leaves both the stored color and the swatch unchanged.
                    If xDialog.ShowDialog(Me) = DialogResult.OK Then
                        setColor(xDialog.Color)
                        button.BackColor = xDialog.Color
                    End If
                End Using
            End Sub
    End Sub

    Private Sub BuildLayout()
        ' See AnnotationTextForm for the rationale behind these two sizes.
        Dim itemSpacing = Math.Max(4, Font.Height \ 3)
        Dim controlWidth = TextRenderer.MeasureText("000000", Font).Width + itemSpacing * 8
        SuspendLayout()
        DialogStyle.SetupDialogWindow(Me)
        nudLineWidth.Width = controlWidth
        nudOpacity.Width = controlWidth
        SetupColorButton(btnLineColor, Function() _lineColor, Sub(c) _lineColor = c, itemSpacing)
        SetupColorButton(btnFillColor, Function() _fillColor, Sub(c) _fillColor = c, itemSpacing)

        Dim table = DialogStyle.CreateFieldTable(4)
        Dim row As Integer = 0
        table.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Color:"), itemSpacing), 0, row)
        table.Controls.Add(btnLineColor, 1, row)
        table.Controls.Add(DialogStyle.FieldLabel(Localization.Tr("Line width (pt):"), itemSpacing), 2, row)
        table.Controls.Add(nudLineWidth, 3, row)
        row += 1
        ' The fill checkbox doubles as the label of the fill color row, lining up with the Color:
        ' label above it.
        table.Controls.Add(chkFill, 0, row)
        table.Controls.Add(btnFillColor, 1, row)
        table.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Fill opacity (%):", "Dekking vulling (%):"), itemSpacing), 2, row)
        table.Controls.Add(nudOpacity, 3, row)
        DialogStyle.ApplyFieldMargins(table, itemSpacing)

        btnAction.Text = "OK"
        AddHandler btnAction.Click, Sub()
                                        DialogResult = DialogResult.OK
                                        Close()
                                    End Sub
        Controls.Add(DialogStyle.CreateRoot(
            DialogStyle.CreateContent(table, itemSpacing),
            DialogStyle.CreateFooter(Me, btnAction, btnCancel, itemSpacing)))

        AcceptButton = btnAction
        CancelButton = btnCancel
        ActiveControl = nudLineWidth
        ResumeLayout(True)
    End Sub
End Class
