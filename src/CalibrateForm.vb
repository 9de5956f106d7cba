' Asks for the real length of a distance already measured in PDF points, derives a scale from it
' and previews it as "1 : n". The constructor fills the controls from the current unit and scale.
' BuildLayout then arranges them and wires the preview handlers, and UpdateResult fills the label
' once. After OK, the caller reads ScaleFactor, SelectedUnit, ApplyToExisting and AllPages, each
' computed from the controls at the moment it is read.
Imports System.Globalization

''' <summary>
''' Dialog for entering the measured real length (in the chosen unit) of a
''' clicked distance, showing the resulting scale and offering the option to
''' apply the scale to the existing dimensions.
''' </summary>
Partial Public Class CalibrateForm

    ''' <summary>
    ''' Measured distance in PDF points. It stays fixed for the dialog's lifetime and is combined
    ''' with the typed length each time ScaleFactor is read.
    ''' </summary>
    Private ReadOnly _lengthPoints As Double
    ''' <summary>
    ''' Decides whether the page-choice row is built at all; when False, rbAllPages is never placed
    ''' on the form.
    ''' </summary>
    Private ReadOnly _multiplePages As Boolean

    Public ReadOnly Property ScaleFactor As Single
        Get
            ' Recomputed on every read, so it follows the current spin value and unit rather than
            ' the values at construction.
            Return MeasureUnits.ScaleFor(_lengthPoints, nudValue.Value, SelectedUnit)
        End Get
    End Property

    Public ReadOnly Property SelectedUnit As String
        Get
            Return CStr(cboUnit.SelectedItem)
        End Get
    End Property

    ''' <summary>True when the existing dimensions must be updated (default).</summary>
    Public ReadOnly Property ApplyToExisting As Boolean
        Get
            Return chkApplyPage.Checked
        End Get
    End Property

    ''' <summary>True when the scale should be applied to every page.</summary>
    Public ReadOnly Property AllPages As Boolean
        Get
            ' Guarded by _multiplePages, so a single-page document reports False whatever the
            ' radio button's state.
            Return _multiplePages AndAlso rbAllPages.Checked
        End Get
    End Property

    ''' <param name="lengthPoints">Length of the clicked distance in PDF points.</param>
    ''' <param name="currentUnit">The document's current scale unit (selected by default).</param>
    ''' <param name="currentScale">The document's current scale factor.</param>
    ''' <param name="multiplePages">When True, ask whether to apply to one page or all pages.</param>
    Public Sub New(ByVal lengthPoints As Double, ByVal currentUnit As String, ByVal currentScale As Single, ByVal multiplePages As Boolean, Optional ByVal baseFont As Font = Nothing)
        ' Font is applied first because BuildLayout measures text and spacing from it.
        If baseFont IsNot Nothing Then
            Me.Font = baseFont
        End If
        _lengthPoints = lengthPoints
        _multiplePages = multiplePages

        rbThisPage.Text = Localization.Pick("This page only", "Alleen deze pagina")
        rbThisPage.AutoSize = True
        rbThisPage.Checked = True
        rbAllPages.Text = Localization.Pick("All pages of this PDF", "Alle pagina's van deze PDF")
        rbAllPages.AutoSize = True

        Text = Localization.Pick("Calibrate Scale", "Schaal kalibreren")

        cboUnit.DropDownStyle = ComboBoxStyle.DropDownList
        cboUnit.Items.AddRange(MeasureUnits.AllUnits)
        ' Falls back to "mm" when the document's unit is not among the offered units, so a unit is
        ' chosen before SelectedUnit is read below.
        cboUnit.SelectedItem = If(cboUnit.Items.Contains(currentUnit), currentUnit, "mm")

        ' Pre-fills the field with the length the current scale already gives this distance, so OK
        ' without changes keeps roughly the same scale.
        Dim initialLength = lengthPoints * MeasureUnits.PointsToUnit(SelectedUnit, currentScale)
        ' Clamped to 0.001, the field's minimum, so a zero or tiny initial length still lands
        ' inside the allowed range.
        DialogStyle.SetupNumber(nudValue, 0.001D, 100000000D, 1D, 3, CSng(Math.Max(0.001, initialLength)))

        chkApplyPage.Text = Localization.Pick("Also apply to the existing dimensions and measurements", "Ook toepassen op de bestaande maatlijnen en metingen")
        chkApplyPage.AutoSize = True
        chkApplyPage.Checked = True

        BuildLayout()
        ' The change handlers are attached in BuildLayout, after the initial value was set, so the
        ' result label must be filled explicitly here.
        UpdateResult()
    End Sub

    Private Sub UpdateResult()
        lblResult.Text = Localization.Pick("Scale: 1 : ", "Schaal: 1 : ") & ScaleFactor.ToString("0.###", CultureInfo.CurrentCulture)
    End Sub

    Private Sub BuildLayout()
        ' Spacing unit scales with the font, e.g. a font height of 15 gives 5, while small fonts
        ' are held at 4.
        Dim itemSpacing = Math.Max(4, Font.Height \ 3)
        ' Wide enough for ten digits plus eight spacing units of padding, so large lengths with
        ' decimals stay readable.
        Dim controlWidth = TextRenderer.MeasureText("0000000000", Font).Width + itemSpacing * 8
        SuspendLayout()
        DialogStyle.SetupDialogWindow(Me)
        nudValue.Width = controlWidth
        cboUnit.Width = TextRenderer.MeasureText("000000", Font).Width + itemSpacing * 8
        AddHandler nudValue.ValueChanged, AddressOf UpdateResult
        AddHandler cboUnit.SelectedIndexChanged, AddressOf UpdateResult

        lblResult.AutoSize = True
        lblResult.ForeColor = Color.FromArgb(100, 100, 100)

        Dim header As New Label With {
            .Text = Localization.Pick("How long is the distance you clicked in reality?", "Hoe lang is de aangeklikte afstand in werkelijkheid?"),
            .AutoSize = True
        }
        Dim table = DialogStyle.CreateFieldTable(3)
        ' The counter advances after each row, so the rows after the optional page choice stay
        ' contiguous whether or not that row is added.
        Dim row As Integer = 0
        table.Controls.Add(header, 0, row)
        table.SetColumnSpan(header, 3)
        row += 1
        table.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Real length:", "Werkelijke lengte:"), itemSpacing), 0, row)
        table.Controls.Add(nudValue, 1, row)
        table.Controls.Add(cboUnit, 2, row)
        row += 1
        table.Controls.Add(lblResult, 1, row)
        table.SetColumnSpan(lblResult, 2)
        row += 1
        If _multiplePages Then
            Dim pagesPanel As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False, .Margin = Padding.Empty}
            pagesPanel.Controls.Add(rbThisPage)
            pagesPanel.Controls.Add(rbAllPages)
            table.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Use for:", "Gebruiken voor:"), itemSpacing), 0, row)
            table.Controls.Add(pagesPanel, 1, row)
            table.SetColumnSpan(pagesPanel, 2)
            row += 1
        End If
        table.Controls.Add(chkApplyPage, 0, row)
        table.SetColumnSpan(chkApplyPage, 3)
        row += 1
        Dim remark As New Label With {
            .Text = Localization.Pick("The scale is saved with this PDF.", "De schaal wordt met deze PDF opgeslagen."),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(100, 100, 100)
        }
        table.Controls.Add(remark, 0, row)
        table.SetColumnSpan(remark, 3)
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
        ActiveControl = nudValue
        ResumeLayout(True)
    End Sub
End Class
