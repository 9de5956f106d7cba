<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PrintOptionsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.grpPages = New System.Windows.Forms.GroupBox()
        Me.rbCurrentPage = New System.Windows.Forms.RadioButton()
        Me.rbAllPages = New System.Windows.Forms.RadioButton()
        Me.rbPages = New System.Windows.Forms.RadioButton()
        Me.txtPages = New System.Windows.Forms.TextBox()
        Me.grpCopies = New System.Windows.Forms.GroupBox()
        Me.lblCopies = New System.Windows.Forms.Label()
        Me.nudCopies = New System.Windows.Forms.NumericUpDown()
        Me.btnPreview = New System.Windows.Forms.Button()
        Me.btnPrint = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpPages.SuspendLayout()
        Me.grpCopies.SuspendLayout()
        CType(Me.nudCopies, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpPages
        '
        Me.grpPages.Controls.Add(Me.txtPages)
        Me.grpPages.Controls.Add(Me.rbPages)
        Me.grpPages.Controls.Add(Me.rbAllPages)
        Me.grpPages.Controls.Add(Me.rbCurrentPage)
        Me.grpPages.Location = New System.Drawing.Point(70, 60)
        Me.grpPages.Name = "grpPages"
        Me.grpPages.Size = New System.Drawing.Size(639, 264)
        Me.grpPages.TabIndex = 0
        Me.grpPages.TabStop = False
        Me.grpPages.Text = "Pages"
        '
        'rbCurrentPage
        '
        Me.rbCurrentPage.AutoSize = True
        Me.rbCurrentPage.Location = New System.Drawing.Point(39, 68)
        Me.rbCurrentPage.Name = "rbCurrentPage"
        Me.rbCurrentPage.Size = New System.Drawing.Size(229, 45)
        Me.rbCurrentPage.TabIndex = 1
        Me.rbCurrentPage.TabStop = True
        Me.rbCurrentPage.Text = "Current page"
        Me.rbCurrentPage.UseVisualStyleBackColor = True
        '
        'rbAllPages
        '
        Me.rbAllPages.AutoSize = True
        Me.rbAllPages.Location = New System.Drawing.Point(39, 119)
        Me.rbAllPages.Name = "rbAllPages"
        Me.rbAllPages.Size = New System.Drawing.Size(176, 45)
        Me.rbAllPages.TabIndex = 1
        Me.rbAllPages.TabStop = True
        Me.rbAllPages.Text = "All pages"
        Me.rbAllPages.UseVisualStyleBackColor = True
        '
        'rbPages
        '
        Me.rbPages.AutoSize = True
        Me.rbPages.Location = New System.Drawing.Point(39, 170)
        Me.rbPages.Name = "rbPages"
        Me.rbPages.Size = New System.Drawing.Size(140, 45)
        Me.rbPages.TabIndex = 1
        Me.rbPages.TabStop = True
        Me.rbPages.Text = "Pages:"
        Me.rbPages.UseVisualStyleBackColor = True
        '
        'txtPages
        '
        Me.txtPages.Location = New System.Drawing.Point(267, 170)
        Me.txtPages.Name = "txtPages"
        Me.txtPages.Size = New System.Drawing.Size(358, 47)
        Me.txtPages.TabIndex = 1
        '
        'grpCopies
        '
        Me.grpCopies.Controls.Add(Me.nudCopies)
        Me.grpCopies.Controls.Add(Me.lblCopies)
        Me.grpCopies.Location = New System.Drawing.Point(70, 355)
        Me.grpCopies.Name = "grpCopies"
        Me.grpCopies.Size = New System.Drawing.Size(639, 148)
        Me.grpCopies.TabIndex = 1
        Me.grpCopies.TabStop = False
        Me.grpCopies.Text = "Copies"
        '
        'lblCopies
        '
        Me.lblCopies.AutoSize = True
        Me.lblCopies.Location = New System.Drawing.Point(39, 65)
        Me.lblCopies.Name = "lblCopies"
        Me.lblCopies.Size = New System.Drawing.Size(263, 41)
        Me.lblCopies.TabIndex = 2
        Me.lblCopies.Text = "Number of copies:"
        '
        'nudCopies
        '
        Me.nudCopies.Location = New System.Drawing.Point(308, 65)
        Me.nudCopies.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudCopies.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudCopies.Name = "nudCopies"
        Me.nudCopies.Size = New System.Drawing.Size(129, 47)
        Me.nudCopies.TabIndex = 2
        Me.nudCopies.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnPreview
        '
        Me.btnPreview.Location = New System.Drawing.Point(70, 538)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(188, 58)
        Me.btnPreview.TabIndex = 2
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'btnPrint
        '
        Me.btnPrint.Location = New System.Drawing.Point(288, 538)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(188, 58)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "Print"
        Me.btnPrint.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(507, 538)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(188, 58)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'PrintOptionsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(17.0!, 41.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(774, 648)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.grpCopies)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.grpPages)
        Me.Controls.Add(Me.btnPreview)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PrintOptionsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ShowInTaskbar = False
        Me.Text = "Print"
        Me.grpPages.ResumeLayout(False)
        Me.grpPages.PerformLayout()
        Me.grpCopies.ResumeLayout(False)
        Me.grpCopies.PerformLayout()
        CType(Me.nudCopies, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpPages As GroupBox
    Friend WithEvents txtPages As TextBox
    Friend WithEvents rbPages As RadioButton
    Friend WithEvents rbAllPages As RadioButton
    Friend WithEvents rbCurrentPage As RadioButton
    Friend WithEvents grpCopies As GroupBox
    Friend WithEvents nudCopies As NumericUpDown
    Friend WithEvents lblCopies As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnPrint As Button
    Friend WithEvents btnPreview As Button
End Class
