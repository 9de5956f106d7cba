''' <summary>Window for creating a new PDF.</summary>
Partial Public Class NewPdfForm

    ''' <summary>
    ''' The constructor lays out two radio buttons, each followed by its own settings panel, and
    ''' only the panel of the checked button is enabled. Sizes follow the font height, so a larger
    ''' baseFont enlarges the fields, the list and the indents together. gap is a third of the font
    ''' height but at least 4 pixels: a 15-pixel font gives 5, and a 9-pixel font gives 4.
    ''' </summary>
    Public Sub New(Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Font = baseFont
        Text = Localization.Pick("New PDF", "Nieuwe PDF")
        Dim gap As Integer = Math.Max(4, Font.Height \ 3)
        Dim fieldWidth = Font.Height * 10
        DialogStyle.SetupDialogWindow(Me)

        rbBlank.Text = Localization.Pick("Blank pages", "Lege pagina's")
        rbBlank.AutoSize = True
        ' Blank pages is the starting choice. The UpdateEnabled call at the end of the constructor
        ' disables the image panel to match.
        rbBlank.Checked = True
        rbImages.Text = Localization.Pick("From images or scans (JPG, PNG, TIFF ...)",
            "Van afbeeldingen of scans (JPG, PNG, TIFF ...)")
        rbImages.AutoSize = True
        ' A switch changes both radio buttons, so UpdateEnabled runs twice. It only copies the
        ' Checked states, so the second call gives the same result.
        AddHandler rbBlank.CheckedChanged, Sub(sender, e) UpdateEnabled()
        AddHandler rbImages.CheckedChanged, Sub(sender, e) UpdateEnabled()

        cboSize.DropDownStyle = ComboBoxStyle.DropDownList
        cboSize.Items.AddRange(PdfBuilder.PageSizeNames)
        ' Index 0 selects the first entry of PdfBuilder.PageSizeNames, which is A4. ToSettings
        ' reads the selected item back as the page size name.
        cboSize.SelectedIndex = 0
        cboSize.Width = fieldWidth
        cboOrientation.DropDownStyle = ComboBoxStyle.DropDownList
        cboOrientation.Items.AddRange({Localization.Pick("Portrait", "Staand"),
            Localization.Pick("Landscape", "Liggend")})
        ' ToSettings treats index 1 as landscape, so these two items must keep this order.
        cboOrientation.SelectedIndex = 0
        cboOrientation.Width = fieldWidth
        ' nudPages only matters for blank pages, and Build still writes at least one page whatever
        ' it holds.
        DialogStyle.SetupNumber(nudPages, 1D, 500D, 1D, 0, 1.0F)
        nudPages.Width = fieldWidth

        ' Blank settings.
        blankPanel.ColumnCount = 2
        blankPanel.AutoSize = True
        ' The left margin of six gaps indents the fields from their radio button, and the bottom
        ' margin separates them from the images option.
        blankPanel.Margin = New Padding(gap * 6, 0, 0, gap * 2)
        blankPanel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Page size:", "Paginaformaat:"), gap), 0, 0)
        blankPanel.Controls.Add(cboSize, 1, 0)
        blankPanel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Orientation:", "Stand:"), gap), 0, 1)
        blankPanel.Controls.Add(cboOrientation, 1, 1)
        blankPanel.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Number of pages:", "Aantal pagina's:"), gap), 0, 2)
        blankPanel.Controls.Add(nudPages, 1, 2)
        DialogStyle.ApplyFieldMargins(blankPanel, gap)

        ' Image settings.
        lstImages.Width = Font.Height * 24
        lstImages.Height = Font.Height * 9
        lstImages.HorizontalScrollbar = True
        lstImages.SelectionMode = SelectionMode.One
        btnAdd.Text = Localization.Pick("Add...", "Toevoegen...")
        btnRemove.Text = Localization.Pick("Remove", "Weghalen")
        btnUp.Text = Localization.Pick("Up", "Omhoog")
        btnDown.Text = Localization.Pick("Down", "Omlaag")
        Dim sideButtons = New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False}
        ' Each side button gets a minimum width of seven font heights, so the column keeps one
        ' width, and a gap below each button spaces them vertically.
        For Each b In {btnAdd, btnRemove, btnUp, btnDown}
            b.AutoSize = True
            b.FlatStyle = FlatStyle.System
            b.MinimumSize = New Size(Font.Height * 7, 0)
            b.Margin = New Padding(0, 0, 0, gap)
            sideButtons.Controls.Add(b)
        Next
        AddHandler btnAdd.Click, Sub(sender, e) AddImages()
        AddHandler btnRemove.Click, Sub(sender, e)
                                        ' Remove does nothing when no item is selected.
                                        If lstImages.SelectedIndex >= 0 Then lstImages.Items.RemoveAt(lstImages.SelectedIndex)
                                    End Sub
        AddHandler btnUp.Click, Sub(sender, e) MoveImage(-1)
        AddHandler btnDown.Click, Sub(sender, e) MoveImage(1)

        chkA4.Text = Localization.Pick("Fit every image on an A4 page",
            "Elke afbeelding passend op een A4-pagina")
        chkA4.AutoSize = True
        imagePanel.ColumnCount = 2
        imagePanel.AutoSize = True
        imagePanel.Margin = New Padding(gap * 6, 0, 0, 0)
        imagePanel.Controls.Add(lstImages, 0, 0)
        imagePanel.Controls.Add(sideButtons, 1, 0)
        imagePanel.Controls.Add(chkA4, 0, 1)
        imagePanel.SetColumnSpan(chkA4, 2)
        imagePanel.Controls.Add(New Label() With {
            .AutoSize = True, .ForeColor = Color.FromArgb(110, 110, 110),
            .MaximumSize = New Size(lstImages.Width + Font.Height * 8, 0),
            .Text = Localization.Pick(
                "Otherwise scans keep their real paper size; large photos are fitted on A4.",
                "Anders houden scans hun echte papierformaat; grote foto's komen passend op A4."),
            .Margin = New Padding(0, gap, 0, 0)}, 0, 2)
        ' The hint label was created inline without a variable, so it is fetched back from its
        ' cell (0, 2) to span both columns.
        imagePanel.SetColumnSpan(imagePanel.GetControlFromPosition(0, 2), 2)

        Dim content = New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False}
        content.Controls.Add(rbBlank)
        content.Controls.Add(blankPanel)
        content.Controls.Add(rbImages)
        content.Controls.Add(imagePanel)

        btnAction.Text = Localization.Pick("Create", "Maken")
        AddHandler btnAction.Click, Sub(sender, e) OnOkClicked()
        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(content, gap),
            DialogStyle.CreateFooter(Me, btnAction, btnCancel, gap)))
        ' Enter triggers Create and Escape triggers Cancel.
        AcceptButton = btnAction
        CancelButton = btnCancel

        UpdateEnabled()
    End Sub

    ''' <summary>
    ''' Disabling a panel also disables every control inside it, so the inactive option's fields
    ''' can't be edited. ToSettings still reads their values.
    ''' </summary>
    Private Sub UpdateEnabled()
        blankPanel.Enabled = rbBlank.Checked
        imagePanel.Enabled = rbImages.Checked
    End Sub

    ''' <summary>
    ''' Shows a multi-select file picker and appends the chosen paths, sorted case-insensitively in
    ''' the current culture, to the end of the list. Cancelling leaves the list unchanged. Duplicate
    ''' paths are not filtered, so a file picked twice yields its pages twice in Build.
    ''' </summary>
    Private Sub AddImages()
        Using dialog As New OpenFileDialog()
            dialog.Title = Localization.Pick("Choose images", "Afbeeldingen kiezen")
            dialog.Filter = Localization.Pick("Images", "Afbeeldingen") & " (*.jpg;*.jpeg;*.png;*.bmp;*.tif;*.tiff;*.gif)|*.jpg;*.jpeg;*.png;*.bmp;*.tif;*.tiff;*.gif"
            dialog.Multiselect = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            For Each file In dialog.FileNames.OrderBy(Function(n) n, StringComparer.CurrentCultureIgnoreCase)
                lstImages.Items.Add(file)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Moves the selected item one place up (-1) or down (+1). With three items and the last one
    ''' selected, direction 1 gives target 3, which equals Count, so nothing happens; no selection
    ''' is also ignored. Reselecting the target lets repeated clicks keep moving the same file.
    ''' </summary>
    Private Sub MoveImage(direction As Integer)
        Dim index = lstImages.SelectedIndex
        Dim target = index + direction
        If index < 0 OrElse target < 0 OrElse target >= lstImages.Items.Count Then Return
        Dim item = lstImages.Items(index)
        lstImages.Items.RemoveAt(index)
        lstImages.Items.Insert(target, item)
        lstImages.SelectedIndex = target
    End Sub

    ''' <summary>
    ''' Only image mode is checked: an empty image list shows a message and keeps the dialog open.
    ''' Otherwise the dialog closes with OK, and ToSettings supplies the chosen values.
    ''' </summary>
    Private Sub OnOkClicked()
        If rbImages.Checked AndAlso lstImages.Items.Count = 0 Then
            MessageBox.Show(Me, Localization.Pick(
                "Add one or more images first.", "Voeg eerst een of meer afbeeldingen toe."),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>The chosen settings after the dialog has been confirmed.</summary>
    Public Function ToSettings() As NewPdfSettings
        ' Every field is filled regardless of mode, so blank settings also carry the image list.
        ' PdfBuilder.Build uses FromImages to decide which fields count.
        Return New NewPdfSettings() With {
            .FromImages = rbImages.Checked,
            .PageSizeName = CStr(cboSize.SelectedItem),
            .Landscape = cboOrientation.SelectedIndex = 1,
            .PageCount = CInt(nudPages.Value),
            .ImageFiles = lstImages.Items.Cast(Of String).ToList(),
            .ImagesOnA4 = chkA4.Checked
        }
    End Function

End Class
