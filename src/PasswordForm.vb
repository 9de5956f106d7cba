''' <summary>
''' A modal password dialog that either asks for an existing password or, in set mode, asks for a
''' new one twice. The constructor stores the mode and font, then BuildLayout nests auto-sized
''' TableLayoutPanels and a button footer, with every spacing derived from a unit measured from the
''' font. The action button, or Enter through AcceptButton, runs btnAction_Click, which either shows
''' an inline error and keeps the dialog open or sets DialogResult to OK and closes it. After OK the
''' caller reads Password; Cancel and Esc close the dialog through the button's DialogResult.
''' </summary>
Public Class PasswordForm

    ''' <summary>
    ''' Fixed at construction; it decides the confirm row, the first label's caption, the action
    ''' caption and whether the length and match checks run.
    ''' </summary>
    Private ReadOnly _setMode As Boolean

    ''' <summary>
    ''' Returns the raw text of the first box; after OK in set mode it is ordinally equal to the
    ''' confirm box.
    ''' </summary>
    Public ReadOnly Property Password As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    ''' <summary>
    ''' The font must be assigned before BuildLayout, because the unit, field width and button sizes
    ''' are all measured from Me.Font once and never recomputed.
    ''' </summary>
    Public Sub New(title As String, message As String, setMode As Boolean,
                   Optional errorText As String = "", Optional baseFont As System.Drawing.Font = Nothing)
        _setMode = setMode
        If baseFont IsNot Nothing Then Me.Font = baseFont
        Me.Text = title
        BuildLayout(message, errorText)
    End Sub

    Private Sub BuildLayout(message As String, errorText As String)
        ' Integer division with a floor of 4: a font height of 15 gives 5, while a height of 9
        ' gives 3, which is raised to 4.
        Dim unit = System.Math.Max(4, Me.Font.Height \ 3)
        ' The width of 34 'x' characters in the current font, so the boxes scale with the font.
        Dim fieldWidth = System.Windows.Forms.TextRenderer.MeasureText(New String("x"c, 34), Me.Font).Width

        ' This is paired with ResumeLayout(True) at the end, so that all the property changes
        ' cause a single layout pass.
        Me.SuspendLayout()

        ' ---- Dialog window ------------------------------------------------
        SetupDialogWindow()

        ' ---- Message ------------------------------------------------------
        lblMessage.Text = message
        lblMessage.AutoSize = True
        ' A height of 0 leaves the height unlimited while long text wraps at fieldWidth plus 20
        ' units, for example plus 100 px when the unit is 5.
        lblMessage.MaximumSize = New System.Drawing.Size(fieldWidth + unit * 20, 0)
        lblMessage.Margin = New System.Windows.Forms.Padding(0, 0, 0, unit * 2)

        ' ---- Error --------------------------------------------------------
        lblError.Text = errorText
        lblError.AutoSize = True
        lblError.ForeColor = System.Drawing.Color.FromArgb(196, 43, 28)
        lblError.Margin = New System.Windows.Forms.Padding(0, unit, 0, 0)
        ' Stays hidden when no initial error is given; ShowError makes it visible later.
        lblError.Visible = Not String.IsNullOrEmpty(errorText)

        ' ---- Inputs -------------------------------------------------------
        For Each txt In {txtPassword, txtConfirm}
            txt.UseSystemPasswordChar = True
            txt.Width = fieldWidth
            txt.Anchor = System.Windows.Forms.AnchorStyles.Left
            txt.Margin = New System.Windows.Forms.Padding(0, 0, 0, unit)
        Next

        chkShow.Text = Localization.Tr("Show password")
        chkShow.AutoSize = True
        chkShow.Margin = New System.Windows.Forms.Padding(0, unit, 0, 0)
        ' The checkbox toggles masking on both boxes together.
        AddHandler chkShow.CheckedChanged, Sub()
                                               txtPassword.UseSystemPasswordChar = Not chkShow.Checked
                                               txtConfirm.UseSystemPasswordChar = Not chkShow.Checked
                                           End Sub

        ' ---- Table fields -------------------------------------------------
        Dim table As New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 2,
            .AutoSize = True,
            .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Margin = System.Windows.Forms.Padding.Empty,
            .Padding = System.Windows.Forms.Padding.Empty
        }
        table.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        table.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))

        ' Rows are appended in order, and the message spans both columns. Without set mode there
        ' is no confirm row, so the checkbox lands in row 2 instead of row 3.
        Dim row = 0
        table.Controls.Add(lblMessage, 0, row)
        table.SetColumnSpan(lblMessage, 2)
        row += 1
        table.Controls.Add(CreateFieldLabel(If(_setMode, Localization.Tr("New password:"), Localization.Tr("Password:")), unit), 0, row)
        table.Controls.Add(txtPassword, 1, row)
        row += 1

        If _setMode Then
            table.Controls.Add(CreateFieldLabel(Localization.Tr("Confirm password:"), unit), 0, row)
            table.Controls.Add(txtConfirm, 1, row)
            row += 1
        End If

        table.Controls.Add(chkShow, 1, row)
        row += 1
        table.Controls.Add(lblError, 1, row)
        row += 1

        ' A white wrapper that pads the table by 4 units on the top and sides and 3 units at the
        ' bottom.
        Dim panel As New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 1,
            .AutoSize = True,
            .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Padding = New System.Windows.Forms.Padding(unit * 4, unit * 4, unit * 4, unit * 3),
            .Margin = System.Windows.Forms.Padding.Empty,
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .BackColor = System.Drawing.Color.White
        }
        panel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        panel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        panel.Controls.Add(table, 0, 0)

        ' The caption must be set before CreateFooter runs, because the footer sizes the buttons
        ' from this text; "OK" is not passed through Localization.Tr.
        btnAction.Text = If(_setMode, Localization.Tr("Protect"), "OK")
        AddHandler btnAction.Click, AddressOf btnAction_Click
        Me.Controls.Add(CreateRoot(panel, CreateFooter(btnAction, btnCancel, unit)))
        ' Enter runs the same validation as a click, while Esc uses btnCancel's DialogResult.
        Me.AcceptButton = btnAction
        Me.CancelButton = btnCancel
        Me.ActiveControl = txtPassword


        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' The bottom margin of one unit matches the text boxes' bottom margin so label and box rows
    ''' stay aligned; the right margin separates the label from the box.
    ''' </summary>
    Private Function CreateFieldLabel(caption As String, unit As Integer) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label() With {
            .Text = caption,
            .AutoSize = True,
            .Anchor = System.Windows.Forms.AnchorStyles.Left,
            .Margin = New System.Windows.Forms.Padding(0, 0, unit * 2, unit)
        }
    End Function

    ''' <summary>
    ''' Replaces any earlier error text. Nothing hides the label again, so it stays until a later
    ''' check overwrites it or the dialog closes.
    ''' </summary>
    Private Sub ShowError(message As String)
        lblError.Text = message
        lblError.Visible = True
    End Sub

    ''' <summary>
    ''' The checks run in order and each returns early, leaving the dialog open. Emptiness is
    ''' checked in both modes; only set mode requires at least 4 characters and an exact ordinal
    ''' match. For example, "abc" fails as too short, and "abcd" against "abcD" fails as a mismatch
    ''' because the comparison is case-sensitive.
    ''' </summary>
    Private Sub btnAction_Click(sender As Object, e As EventArgs)
        If txtPassword.Text.Length = 0 Then
            ShowError(Localization.Tr("Please enter a password."))
            txtPassword.Focus()
            Return
        End If

        If _setMode Then
            If txtPassword.Text.Length < 4 Then
                ShowError(Localization.Tr("Use at least 4 characters."))
                txtPassword.Focus()
                Return
            End If

            If Not String.Equals(txtPassword.Text, txtConfirm.Text, System.StringComparison.Ordinal) Then
                ShowError(Localization.Tr("The passwords do not match."))
                ' Selecting the confirm text lets retyping replace it directly.
                txtConfirm.SelectAll()
                txtConfirm.Focus()
                Return
            End If
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Function CreateFooter(actionButton As System.Windows.Forms.Button,
                                  cancelButton As System.Windows.Forms.Button,
                                  unit As Integer) As System.Windows.Forms.FlowLayoutPanel
        ' Both buttons get the width of the wider caption plus 8 units. For example, captions of
        ' 40 and 52 px with a unit of 5 give 92 px.
        Dim buttonWidth = System.Math.Max(
            System.Windows.Forms.TextRenderer.MeasureText(Localization.Tr("Cancel"), Me.Font).Width,
            System.Windows.Forms.TextRenderer.MeasureText(actionButton.Text, Me.Font).Width) + unit * 8
        Dim buttonHeight = Me.Font.Height + unit * 3

        For Each button In {actionButton, cancelButton}
            button.AutoSize = False
            button.Size = New System.Drawing.Size(buttonWidth, buttonHeight)
            button.Margin = New System.Windows.Forms.Padding(unit * 2, 0, 0, 0)
            button.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            button.UseVisualStyleBackColor = False
            button.Cursor = System.Windows.Forms.Cursors.Hand
        Next

        actionButton.BackColor = System.Drawing.Color.FromArgb(0, 103, 192)
        actionButton.ForeColor = System.Drawing.Color.White
        actionButton.FlatAppearance.BorderSize = 0
        actionButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(0, 90, 170)
        actionButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(0, 75, 145)

        ' This must match the "Cancel" text measured above, or the computed button width will not
        ' fit the caption.
        cancelButton.Text = Localization.Tr("Cancel")
        cancelButton.BackColor = System.Drawing.Color.White
        cancelButton.ForeColor = System.Drawing.Color.Black
        cancelButton.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(180, 180, 180)
        cancelButton.FlatAppearance.BorderSize = 1
        cancelButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(235, 235, 235)
        cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        ' RightToLeft places the first control added, Cancel, at the right edge and the action
        ' button to its left; WrapContents False keeps both on one line.
        Dim footer As New System.Windows.Forms.FlowLayoutPanel() With {
            .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft,
            .AutoSize = True,
            .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .BackColor = System.Drawing.Color.FromArgb(243, 243, 243),
            .Padding = New System.Windows.Forms.Padding(unit * 3),
            .Margin = System.Windows.Forms.Padding.Empty,
            .WrapContents = False
        }
        footer.Controls.Add(cancelButton)
        footer.Controls.Add(actionButton)
        Return footer
    End Function
    ''' <summary>
    ''' A fixed, non-resizable dialog centred on its parent that grows and shrinks to fit its
    ''' auto-sized content.
    ''' </summary>
    Private Sub SetupDialogWindow()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.BackColor = System.Drawing.Color.White
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    End Sub
    ''' <summary>
    ''' Stacks the content above the footer in two auto-sized rows, so the form's auto-size follows
    ''' both.
    ''' </summary>
    Private Function CreateRoot(content As System.Windows.Forms.Control,
                                footer As System.Windows.Forms.Control) As System.Windows.Forms.TableLayoutPanel
        Dim root As New System.Windows.Forms.TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 2,
            .AutoSize = True,
            .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Location = New System.Drawing.Point(0, 0),
            .Margin = System.Windows.Forms.Padding.Empty,
            .Padding = System.Windows.Forms.Padding.Empty,
            .BackColor = System.Drawing.Color.White
        }
        root.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        root.Controls.Add(content, 0, 0)
        root.Controls.Add(footer, 0, 1)
        Return root
    End Function


End Class
