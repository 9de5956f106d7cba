<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InsertPagesForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpSource = New System.Windows.Forms.GroupBox()
        Me.rbFromPdf = New System.Windows.Forms.RadioButton()
        Me.rbBlankPage = New System.Windows.Forms.RadioButton()
        Me.lblPdfFile = New System.Windows.Forms.Label()
        Me.txtPdfFile = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.lblSourcePages = New System.Windows.Forms.Label()
        Me.txtSourcePages = New System.Windows.Forms.TextBox()
        Me.grpPosition = New System.Windows.Forms.GroupBox()
        Me.rbBeforeCurrent = New System.Windows.Forms.RadioButton()
        Me.rbAfterCurrent = New System.Windows.Forms.RadioButton()
        Me.rbBeforePage = New System.Windows.Forms.RadioButton()
        Me.nudPageNumber = New System.Windows.Forms.NumericUpDown()
        Me.btnInsert = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpSource.SuspendLayout()
        Me.grpPosition.SuspendLayout()
        CType(Me.nudPageNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpSource
        '
        Me.grpSource.Controls.Add(Me.txtSourcePages)
        Me.grpSource.Controls.Add(Me.lblSourcePages)
        Me.grpSource.Controls.Add(Me.btnBrowse)
        Me.grpSource.Controls.Add(Me.txtPdfFile)
        Me.grpSource.Controls.Add(Me.lblPdfFile)
        Me.grpSource.Controls.Add(Me.rbBlankPage)
        Me.grpSource.Controls.Add(Me.rbFromPdf)
        Me.grpSource.Location = New System.Drawing.Point(838, 135)
        Me.grpSource.Name = "grpSource"
        Me.grpSource.Size = New System.Drawing.Size(1016, 335)
        Me.grpSource.TabIndex = 0
        Me.grpSource.TabStop = False
        Me.grpSource.Text = "Source"
        '
        'rbFromPdf
        '
        Me.rbFromPdf.AutoSize = True
        Me.rbFromPdf.Location = New System.Drawing.Point(34, 59)
        Me.rbFromPdf.Name = "rbFromPdf"
        Me.rbFromPdf.Size = New System.Drawing.Size(265, 45)
        Me.rbFromPdf.TabIndex = 0
        Me.rbFromPdf.TabStop = True
        Me.rbFromPdf.Text = "Pages from PDF"
        Me.rbFromPdf.UseVisualStyleBackColor = True
        '
        'rbBlankPage
        '
        Me.rbBlankPage.AutoSize = True
        Me.rbBlankPage.Location = New System.Drawing.Point(34, 110)
        Me.rbBlankPage.Name = "rbBlankPage"
        Me.rbBlankPage.Size = New System.Drawing.Size(201, 45)
        Me.rbBlankPage.TabIndex = 1
        Me.rbBlankPage.TabStop = True
        Me.rbBlankPage.Text = "Blank page"
        Me.rbBlankPage.UseVisualStyleBackColor = True
        '
        'lblPdfFile
        '
        Me.lblPdfFile.AutoSize = True
        Me.lblPdfFile.Location = New System.Drawing.Point(34, 169)
        Me.lblPdfFile.Name = "lblPdfFile"
        Me.lblPdfFile.Size = New System.Drawing.Size(125, 41)
        Me.lblPdfFile.TabIndex = 2
        Me.lblPdfFile.Text = "PDF file:"
        '
        'txtPdfFile
        '
        Me.txtPdfFile.Location = New System.Drawing.Point(284, 163)
        Me.txtPdfFile.Name = "txtPdfFile"
        Me.txtPdfFile.Size = New System.Drawing.Size(250, 47)
        Me.txtPdfFile.TabIndex = 3
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(555, 160)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(188, 58)
        Me.btnBrowse.TabIndex = 4
        Me.btnBrowse.Text = "Browse ..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'lblSourcePages
        '
        Me.lblSourcePages.AutoSize = True
        Me.lblSourcePages.Location = New System.Drawing.Point(34, 227)
        Me.lblSourcePages.Name = "lblSourcePages"
        Me.lblSourcePages.Size = New System.Drawing.Size(103, 41)
        Me.lblSourcePages.TabIndex = 5
        Me.lblSourcePages.Text = "Pages:"
        '
        'txtSourcePages
        '
        Me.txtSourcePages.Location = New System.Drawing.Point(284, 224)
        Me.txtSourcePages.Name = "txtSourcePages"
        Me.txtSourcePages.Size = New System.Drawing.Size(250, 47)
        Me.txtSourcePages.TabIndex = 6
        '
        'grpPosition
        '
        Me.grpPosition.Controls.Add(Me.nudPageNumber)
        Me.grpPosition.Controls.Add(Me.rbBeforePage)
        Me.grpPosition.Controls.Add(Me.rbAfterCurrent)
        Me.grpPosition.Controls.Add(Me.rbBeforeCurrent)
        Me.grpPosition.Location = New System.Drawing.Point(850, 507)
        Me.grpPosition.Name = "grpPosition"
        Me.grpPosition.Size = New System.Drawing.Size(1004, 399)
        Me.grpPosition.TabIndex = 1
        Me.grpPosition.TabStop = False
        Me.grpPosition.Text = "Insert position"
        '
        'rbBeforeCurrent
        '
        Me.rbBeforeCurrent.AutoSize = True
        Me.rbBeforeCurrent.Location = New System.Drawing.Point(22, 64)
        Me.rbBeforeCurrent.Name = "rbBeforeCurrent"
        Me.rbBeforeCurrent.Size = New System.Drawing.Size(318, 45)
        Me.rbBeforeCurrent.TabIndex = 0
        Me.rbBeforeCurrent.TabStop = True
        Me.rbBeforeCurrent.Text = "Before current page"
        Me.rbBeforeCurrent.UseVisualStyleBackColor = True
        '
        'rbAfterCurrent
        '
        Me.rbAfterCurrent.AutoSize = True
        Me.rbAfterCurrent.Location = New System.Drawing.Point(22, 115)
        Me.rbAfterCurrent.Name = "rbAfterCurrent"
        Me.rbAfterCurrent.Size = New System.Drawing.Size(296, 45)
        Me.rbAfterCurrent.TabIndex = 1
        Me.rbAfterCurrent.TabStop = True
        Me.rbAfterCurrent.Text = "After current page"
        Me.rbAfterCurrent.UseVisualStyleBackColor = True
        '
        'rbBeforePage
        '
        Me.rbBeforePage.AutoSize = True
        Me.rbBeforePage.Location = New System.Drawing.Point(22, 166)
        Me.rbBeforePage.Name = "rbBeforePage"
        Me.rbBeforePage.Size = New System.Drawing.Size(223, 45)
        Me.rbBeforePage.TabIndex = 2
        Me.rbBeforePage.TabStop = True
        Me.rbBeforePage.Text = "Before page:"
        Me.rbBeforePage.UseVisualStyleBackColor = True
        '
        'nudPageNumber
        '
        Me.nudPageNumber.Location = New System.Drawing.Point(326, 166)
        Me.nudPageNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPageNumber.Name = "nudPageNumber"
        Me.nudPageNumber.Size = New System.Drawing.Size(300, 47)
        Me.nudPageNumber.TabIndex = 3
        Me.nudPageNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnInsert
        '
        Me.btnInsert.Location = New System.Drawing.Point(850, 929)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(188, 58)
        Me.btnInsert.TabIndex = 2
        Me.btnInsert.Text = "Insert"
        Me.btnInsert.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(1122, 929)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(188, 58)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'InsertPagesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(17.0!, 41.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1917, 1015)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnInsert)
        Me.Controls.Add(Me.grpPosition)
        Me.Controls.Add(Me.grpSource)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "InsertPagesForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Insert Pages"
        Me.grpSource.ResumeLayout(False)
        Me.grpSource.PerformLayout()
        Me.grpPosition.ResumeLayout(False)
        Me.grpPosition.PerformLayout()
        CType(Me.nudPageNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpSource As GroupBox
    Friend WithEvents rbFromPdf As RadioButton
    Friend WithEvents rbBlankPage As RadioButton
    Friend WithEvents lblPdfFile As Label
    Friend WithEvents btnBrowse As Button
    Friend WithEvents txtPdfFile As TextBox
    Friend WithEvents lblSourcePages As Label
    Friend WithEvents txtSourcePages As TextBox
    Friend WithEvents grpPosition As GroupBox
    Friend WithEvents rbBeforeCurrent As RadioButton
    Friend WithEvents rbAfterCurrent As RadioButton
    Friend WithEvents nudPageNumber As NumericUpDown
    Friend WithEvents rbBeforePage As RadioButton
    Friend WithEvents btnInsert As Button
    Friend WithEvents btnCancel As Button
End Class
