''' <summary>
''' Shows a license dialog that reports the current license state and lets the user enter a name,
''' e-mail and key to activate. The constructor stores an optional reason and applies an optional
''' font. It then builds the whole control tree in code and calls UpdateStatus. UpdateStatus reads
''' LicenseManager's state to fill the colored status banner, prefill the fields when licensed and
''' hide the buy button. Activate passes the three text boxes to LicenseManager.TryActivate, shows
''' the returned message, refreshes the banner, and closes with DialogResult.OK only on success.
''' </summary>
Public Class LicenseForm

    ''' <summary>
    ''' Extra text shown above the banner while the product is not licensed; it is fixed at
    ''' construction and read by each UpdateStatus call.
    ''' </summary>
    Private ReadOnly _reason As String

    Public Sub New(Optional ByVal reason As String = "", Optional ByVal baseFont As Font = Nothing)
        ' Nothing is replaced by an empty string, so later comparison and concatenation in
        ' UpdateStatus always work on a real string.
        _reason = If(reason, "")
        ' The font must be applied before BuildLayout, because every size, margin and width there
        ' is derived from Me.Font.
        If baseFont IsNot Nothing Then Me.Font = baseFont
        Me.Text = Localization.Tr("Mesurio PDF License")
        BuildLayout()
        ' BuildLayout must run first, because UpdateStatus writes into lblStatus, pnlStatus and
        ' btnBuy, which BuildLayout configures and places.
        UpdateStatus()
    End Sub

    Private Sub BuildLayout()
        ' Every dimension below scales with the form's own font so the dialog
        ' stays proportionate on high-DPI screens and with different font sizes.
        Dim pad As Integer = Math.Max(4, Me.Font.Height \ 3)
        ' pad is a third of the font height with a floor of 4 pixels, so a 15-pixel font height
        ' gives 15 \ 3 = 5. contentWidth is the measured width of 44 "x" characters and is the
        ' shared width for the text boxes and the hint label.
        Dim contentWidth As Integer = TextRenderer.MeasureText(New String("x"c, 44), Me.Font).Width

        Dim backgroundColor As Color = Color.White
        Dim panelColor As Color = Color.FromArgb(243, 243, 243)
        Dim textColor As Color = Color.FromArgb(64, 64, 64)

        ' SuspendLayout pairs with ResumeLayout(True) at the end, so the nested auto-sized panels
        ' are measured once after everything is added rather than after each change.
        Me.SuspendLayout()

        ' -- Dialog window -----------------------------------------------
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = backgroundColor
        ' With AutoSize and GrowAndShrink, the form takes its size from mainLayout, so no client
        ' size is set explicitly.
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' -- Status banner -----------------------------------------------
        lblStatus.AutoSize = True
        ' The banner text may run wider than the inputs, up to contentWidth plus 30 pads (150
        ' extra pixels when pad is 5). A height of 0 means no height limit, so long messages wrap
        ' onto more lines instead of being clipped.
        lblStatus.MaximumSize = New Size(contentWidth + pad * 30, 0)
        lblStatus.Margin = Padding.Empty
        ' The label is placed by hand inside the panel, offset by three pads to match the panel's
        ' own padding.
        lblStatus.Location = New Point(pad * 3, pad * 3)

        pnlStatus.AutoSize = True
        pnlStatus.AutoSizeMode = AutoSizeMode.GrowAndShrink
        pnlStatus.Padding = New Padding(pad * 3)
        pnlStatus.Margin = New Padding(pad, pad, pad, pad * 2)
        pnlStatus.Dock = DockStyle.Fill
        pnlStatus.Controls.Add(lblStatus)

        ' -- Activation inputs -------------------------------------------
        Dim inputRows As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 4,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        inputRows.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        inputRows.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' One auto-size row per RowCount entry: name, e-mail, key and the hint underneath.
        For i As Integer = 1 To 4
            inputRows.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        Dim lblName As New Label() With {.Text = Localization.Tr("Name:")}
        Dim lblEmail As New Label() With {.Text = Localization.Tr("E-mail:")}
        Dim lblKey As New Label() With {.Text = Localization.Tr("License key:")}
        For Each caption As Label In {lblName, lblEmail, lblKey}
            caption.AutoSize = True
            caption.ForeColor = textColor
            caption.Anchor = AnchorStyles.Left
            caption.Margin = New Padding(0, pad, pad * 3, pad)
        Next
        ' The key caption is pinned to the top of its cell with extra top margin, so it lines up
        ' with the first line of the three-line key box rather than its vertical middle.
        lblKey.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        lblKey.Margin = New Padding(0, pad * 2, pad * 3, pad)

        For Each input As TextBox In {txtName, txtEmail}
            input.Width = contentWidth
            input.Margin = New Padding(0, pad, 0, pad)
        Next

        ' Show the whole multi-line key at once.
        txtKey.Multiline = True
        txtKey.WordWrap = True
        ' With AcceptsReturn off, pressing Enter in the key box triggers the form's AcceptButton
        ' (Activate) instead of inserting a line break.
        txtKey.AcceptsReturn = False
        txtKey.ScrollBars = ScrollBars.None
        txtKey.Width = contentWidth
        ' Room for three text lines plus two pads, so a 15-pixel font with a 5-pixel pad gives 15
        ' * 3 + 10 = 55 pixels.
        txtKey.Height = Me.Font.Height * 3 + pad * 2
        ' The key uses a monospace face at the form's point size, so its characters line up and
        ' are easier to compare with the purchase e-mail.
        txtKey.Font = New Font(FontFamily.GenericMonospace, Me.Font.SizeInPoints)
        txtKey.Margin = New Padding(0, pad, 0, pad)

        Dim lblKeyHint As New Label() With {
            .Text = Localization.Tr("Enter the name, e-mail address and key exactly as in your purchase e-mail."),
            .AutoSize = True,
            .MaximumSize = New Size(contentWidth, 0),
            .ForeColor = Color.FromArgb(120, 120, 120),
            .Margin = New Padding(0, 0, 0, pad)
        }

        inputRows.Controls.Add(lblName, 0, 0)
        inputRows.Controls.Add(txtName, 1, 0)
        inputRows.Controls.Add(lblEmail, 0, 1)
        inputRows.Controls.Add(txtEmail, 1, 1)
        inputRows.Controls.Add(lblKey, 0, 2)
        inputRows.Controls.Add(txtKey, 1, 2)
        ' The hint goes only in column 1 of row 3, so it sits under the key box and leaves the
        ' caption column empty.
        inputRows.Controls.Add(lblKeyHint, 1, 3)

        Dim activateBox As New GroupBox() With {
            .Text = Localization.Tr("Activate license"),
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(pad * 2),
            .Margin = New Padding(pad),
            .Dock = DockStyle.Fill
        }
        ' inputRows is not docked, so its location is set to the group box's display rectangle to
        ' keep it clear of the caption and border.
        activateBox.Controls.Add(inputRows) : inputRows.Location = activateBox.DisplayRectangle.Location

        Dim topArea As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(pad * 3, pad * 3, pad * 3, pad * 2),
            .Margin = Padding.Empty,
            .Dock = DockStyle.Fill,
            .BackColor = backgroundColor
        }
        topArea.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        topArea.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        topArea.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        topArea.Controls.Add(pnlStatus, 0, 0)
        topArea.Controls.Add(activateBox, 0, 1)

        ' -- Buttons ------------------------------------------------------
        btnBuy.Text = Localization.Tr("Buy license...")
        btnActivate.Text = Localization.Tr("Activate")
        btnClose.Text = Localization.Tr("Close")

        ' All three buttons share one size, based on the localized "Buy license..." caption plus
        ' six pads. For example, a 90-pixel caption with a 5-pixel pad gives 120 pixels wide, and
        ' height is font height plus three pads.
        Dim buttonWidth As Integer = TextRenderer.MeasureText(Localization.Tr("Buy license..."), Me.Font).Width + pad * 6
        Dim buttonHeight As Integer = Me.Font.Height + pad * 3
        For Each dialogButton As Button In {btnBuy, btnActivate, btnClose}
            dialogButton.AutoSize = False
            dialogButton.Size = New Size(buttonWidth, buttonHeight)
            dialogButton.FlatStyle = FlatStyle.Flat
            dialogButton.UseVisualStyleBackColor = False
            dialogButton.Cursor = Cursors.Hand
            dialogButton.Anchor = AnchorStyles.None
        Next
        btnBuy.Margin = New Padding(0, 0, pad * 4, 0)
        btnActivate.Margin = New Padding(0, 0, pad * 2, 0)
        btnClose.Margin = Padding.Empty

        btnBuy.BackColor = Color.FromArgb(16, 124, 16)
        btnBuy.ForeColor = Color.White
        btnBuy.FlatAppearance.BorderSize = 0
        btnBuy.FlatAppearance.MouseOverBackColor = Color.FromArgb(12, 104, 12)

        btnActivate.BackColor = Color.FromArgb(0, 103, 192)
        btnActivate.ForeColor = Color.White
        btnActivate.FlatAppearance.BorderSize = 0
        btnActivate.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)

        btnClose.BackColor = Color.White
        btnClose.ForeColor = Color.Black
        btnClose.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        btnClose.FlatAppearance.BorderSize = 1
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)
        ' DialogResult.Cancel lets a click on Close end a ShowDialog call without needing its own
        ' Click handler.
        btnClose.DialogResult = DialogResult.Cancel

        AddHandler btnBuy.Click, AddressOf btnBuy_Click
        AddHandler btnActivate.Click, AddressOf btnActivate_Click

        ' Four explicit columns: [buy][stretch][activate][close].
        Dim buttonRow As New TableLayoutPanel() With {
            .ColumnCount = 4,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Fill,
            .BackColor = panelColor,
            .Padding = New Padding(pad * 3),
            .Margin = Padding.Empty
        }
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' The 100 percent column absorbs all spare width, pushing Activate and Close to the right
        ' edge while Buy stays left; column 1 holds no control.
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        buttonRow.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        buttonRow.Controls.Add(btnBuy, 0, 0)
        buttonRow.Controls.Add(btnActivate, 2, 0)
        buttonRow.Controls.Add(btnClose, 3, 0)

        ' -- Main layout --------------------------------------------------
        Dim mainLayout As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Location = New Point(0, 0),
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .BackColor = backgroundColor
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.Controls.Add(topArea, 0, 0)
        mainLayout.Controls.Add(buttonRow, 0, 1)
        Me.Controls.Add(mainLayout)

        ' -- Tab order ----------------------------------------------------
        txtName.TabIndex = 0
        txtEmail.TabIndex = 1
        txtKey.TabIndex = 2
        ' TabIndex values are ordered within each parent: the text boxes inside inputRows, topArea
        ' before buttonRow inside mainLayout, and the buttons left to right inside buttonRow.
        topArea.TabIndex = 0
        buttonRow.TabIndex = 1
        btnBuy.TabIndex = 0
        btnActivate.TabIndex = 1
        btnClose.TabIndex = 2

        ' Enter triggers Activate and Escape triggers Close, wherever focus is in the dialog.
        Me.AcceptButton = btnActivate
        Me.CancelButton = btnClose

        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the banner from LicenseManager.State on every call, at construction and again after
    ''' each activation attempt. Any state other than Licensed or Trial falls through to the
    ''' trial-ended text.
    ''' </summary>
    Private Sub UpdateStatus()
        Dim message As String = ""
        Dim panelColor As Color

        Select Case LicenseManager.State
            Case LicenseManager.LicenseState.Licensed
                message = Localization.Tr("Licensed to: ") & LicenseManager.LicensedName & " (" & LicenseManager.LicensedEmail & ")" & Environment.NewLine & Localization.Tr("Thank you for your purchase!")
                panelColor = Color.FromArgb(223, 246, 221)
                ' Only the licensed branch fills the text boxes, with the stored name and e-mail;
                ' the other branches leave whatever the user typed.
                txtName.Text = LicenseManager.LicensedName
                txtEmail.Text = LicenseManager.LicensedEmail
            Case LicenseManager.LicenseState.Trial
                Dim daysLeft As Integer = LicenseManager.TrialDaysLeft
                ' Singular wording is used only for exactly one day: 1 gives " day left.", while 0
                ' or 3 give " days left.".
                message = Localization.Tr("Trial version - ") & daysLeft.ToString() & If(daysLeft = 1, Localization.Tr(" day left."), Localization.Tr(" days left.")) & Environment.NewLine & Localization.Tr("All features are available during the trial.")
                panelColor = Color.FromArgb(255, 244, 206)
            Case Else
                message = Localization.Tr("Your ") & (14).ToString() & Localization.Tr("-day trial has ended.") & Environment.NewLine & Localization.Tr("Mesurio PDF now works in view-only mode: you can open and view PDF files, ") & Localization.Tr("but not edit, save, export or print them.") & Environment.NewLine & Localization.Tr("Buy a license to unlock all features.")
                panelColor = Color.FromArgb(253, 231, 233)
        End Select

        ' The reason appears only when not licensed, placed above the state text with a blank line
        ' between them.
        If _reason <> "" AndAlso LicenseManager.State <> LicenseManager.LicenseState.Licensed Then
            message = _reason & Environment.NewLine & Environment.NewLine & message
        End If

        lblStatus.Text = message
        pnlStatus.BackColor = panelColor
        ' Buy is hidden only in the licensed state; trial and expired states both show it.
        btnBuy.Visible = (LicenseManager.State <> LicenseManager.LicenseState.Licensed)
    End Sub

    Private Sub btnBuy_Click(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrWhiteSpace("") Then
            MessageBox.Show(Me, Localization.Tr("The online store is not available yet.") & If(String.IsNullOrWhiteSpace(""), "", Environment.NewLine & Environment.NewLine & Localization.Tr("Please contact ") & Localization.Tr(" to buy a license.")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A failure to launch the shell handler is caught and shown as a warning, instead of
        ' escaping from the click handler.
        Try
            Process.Start(New ProcessStartInfo("") With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, Localization.Tr("The web page could not be opened:") & Environment.NewLine & "", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub btnActivate_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim message As String = ""
        ' TryActivate reports success through its return value and fills message by reference in
        ' either case; the message box icon follows that result.
        Dim success As Boolean = LicenseManager.TryActivate(txtName.Text, txtEmail.Text, txtKey.Text, message)
        MessageBox.Show(Me, message, Me.Text, MessageBoxButtons.OK, If(success, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        ' UpdateStatus runs even after a failed attempt, so the banner always reflects
        ' LicenseManager's state after the call.
        UpdateStatus()
        If success Then
            ' DialogResult.OK lets a caller of ShowDialog tell a successful activation apart from
            ' Close, which returns Cancel.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub
End Class
