<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormNoteEditor
    Inherits System.Windows.Forms.Form

    'Formularz przesłania metodę dispose, aby wyczyścić listę składników.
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

    'Wymagane przez projektanta
    Private components As System.ComponentModel.IContainer

    'UWAGA: następująca procedura jest wymagana przez Projektanta formularzy systemu Windows
    'Oprogramowanie do modyfikowania procedury jest dostępne za pomocą Projektanta formularzy systemu Windows.  
    'Nie należy modyfikować jej za pomocą edytora kodu.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblTitle = New Label()
        txtTitle = New TextBox()
        lblText = New Label()
        txtText = New TextBox()
        grpArrow = New GroupBox()
        numLineWidth = New NumericUpDown()
        numArrowWidth = New NumericUpDown()
        Label3 = New Label()
        Label1 = New Label()
        Label2 = New Label()
        numArrowLength = New NumericUpDown()
        btnOK = New Button()
        btnCancel = New Button()
        lblFontSize = New Label()
        numFontSize = New NumericUpDown()
        btnBackgroundColor = New Button()
        btnTextColor = New Button()
        btnBorderColor = New Button()
        btnArrowColor = New Button()
        Label4 = New Label()
        Label5 = New Label()
        Label6 = New Label()
        Label7 = New Label()
        grpArrow.SuspendLayout()
        CType(numLineWidth, ComponentModel.ISupportInitialize).BeginInit()
        CType(numArrowWidth, ComponentModel.ISupportInitialize).BeginInit()
        CType(numArrowLength, ComponentModel.ISupportInitialize).BeginInit()
        CType(numFontSize, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(26, 50)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(74, 41)
        lblTitle.TabIndex = 0
        lblTitle.Text = "Title"
        ' 
        ' txtTitle
        ' 
        txtTitle.Location = New Point(164, 44)
        txtTitle.Name = "txtTitle"
        txtTitle.Size = New Size(250, 47)
        txtTitle.TabIndex = 1
        ' 
        ' lblText
        ' 
        lblText.AutoSize = True
        lblText.Location = New Point(26, 127)
        lblText.Name = "lblText"
        lblText.Size = New Size(103, 41)
        lblText.TabIndex = 2
        lblText.Text = "lblText"
        ' 
        ' txtText
        ' 
        txtText.AcceptsReturn = True
        txtText.Location = New Point(164, 121)
        txtText.Multiline = True
        txtText.Name = "txtText"
        txtText.ScrollBars = ScrollBars.Vertical
        txtText.Size = New Size(490, 118)
        txtText.TabIndex = 3
        ' 
        ' grpArrow
        ' 
        grpArrow.Controls.Add(numLineWidth)
        grpArrow.Controls.Add(numArrowWidth)
        grpArrow.Controls.Add(Label3)
        grpArrow.Controls.Add(Label1)
        grpArrow.Controls.Add(Label2)
        grpArrow.Controls.Add(numArrowLength)
        grpArrow.Location = New Point(90, 286)
        grpArrow.Name = "grpArrow"
        grpArrow.Size = New Size(780, 320)
        grpArrow.TabIndex = 4
        grpArrow.TabStop = False
        grpArrow.Text = "Arrow settings"
        ' 
        ' numLineWidth
        ' 
        numLineWidth.DecimalPlaces = 1
        numLineWidth.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        numLineWidth.Location = New Point(387, 229)
        numLineWidth.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        numLineWidth.Minimum = New Decimal(New Integer() {5, 0, 0, 65536})
        numLineWidth.Name = "numLineWidth"
        numLineWidth.Size = New Size(300, 47)
        numLineWidth.TabIndex = 8
        numLineWidth.Value = New Decimal(New Integer() {2, 0, 0, 0})
        ' 
        ' numArrowWidth
        ' 
        numArrowWidth.DecimalPlaces = 1
        numArrowWidth.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        numArrowWidth.Location = New Point(387, 155)
        numArrowWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numArrowWidth.Name = "numArrowWidth"
        numArrowWidth.Size = New Size(300, 47)
        numArrowWidth.TabIndex = 7
        numArrowWidth.Value = New Decimal(New Integer() {5, 0, 0, 0})
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(50, 229)
        Label3.Name = "Label3"
        Label3.Size = New Size(154, 41)
        Label3.TabIndex = 6
        Label3.Text = "Line width"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(41, 76)
        Label1.Name = "Label1"
        Label1.Size = New Size(190, 41)
        Label1.TabIndex = 5
        Label1.Text = "Arrow length"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(50, 157)
        Label2.Name = "Label2"
        Label2.Size = New Size(179, 41)
        Label2.TabIndex = 5
        Label2.Text = "Arrow width"
        ' 
        ' numArrowLength
        ' 
        numArrowLength.DecimalPlaces = 1
        numArrowLength.Location = New Point(387, 74)
        numArrowLength.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numArrowLength.Name = "numArrowLength"
        numArrowLength.Size = New Size(300, 47)
        numArrowLength.TabIndex = 0
        numArrowLength.Value = New Decimal(New Integer() {10, 0, 0, 0})
        ' 
        ' btnOK
        ' 
        btnOK.Location = New Point(96, 585)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(188, 58)
        btnOK.TabIndex = 5
        btnOK.Text = "btnOK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(96, 668)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(188, 58)
        btnCancel.TabIndex = 6
        btnCancel.Text = "btnCancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' lblFontSize
        ' 
        lblFontSize.AutoSize = True
        lblFontSize.Location = New Point(1090, 296)
        lblFontSize.Name = "lblFontSize"
        lblFontSize.Size = New Size(279, 41)
        lblFontSize.TabIndex = 7
        lblFontSize.Text = "Font size (pt):"
        ' 
        ' numFontSize
        ' 
        numFontSize.DecimalPlaces = 1
        numFontSize.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        numFontSize.Location = New Point(1412, 290)
        numFontSize.Maximum = New Decimal(New Integer() {72, 0, 0, 0})
        numFontSize.Minimum = New Decimal(New Integer() {4, 0, 0, 0})
        numFontSize.Name = "numFontSize"
        numFontSize.Size = New Size(300, 47)
        numFontSize.TabIndex = 8
        numFontSize.Value = New Decimal(New Integer() {9, 0, 0, 0})
        ' 
        ' btnBackgroundColor
        ' 
        btnBackgroundColor.Location = New Point(1412, 353)
        btnBackgroundColor.Name = "btnBackgroundColor"
        btnBackgroundColor.Size = New Size(362, 58)
        btnBackgroundColor.TabIndex = 9
        btnBackgroundColor.Text = "btnBackgroundColor"
        btnBackgroundColor.UseVisualStyleBackColor = True
        ' 
        ' btnTextColor
        ' 
        btnTextColor.Location = New Point(1412, 417)
        btnTextColor.Name = "btnTextColor"
        btnTextColor.Size = New Size(362, 58)
        btnTextColor.TabIndex = 10
        btnTextColor.Text = "btnTextColor"
        btnTextColor.UseVisualStyleBackColor = True
        ' 
        ' btnBorderColor
        ' 
        btnBorderColor.Location = New Point(1412, 481)
        btnBorderColor.Name = "btnBorderColor"
        btnBorderColor.Size = New Size(362, 58)
        btnBorderColor.TabIndex = 11
        btnBorderColor.Text = "btnBorderColor"
        btnBorderColor.UseVisualStyleBackColor = True
        ' 
        ' btnArrowColor
        ' 
        btnArrowColor.Location = New Point(1412, 545)
        btnArrowColor.Name = "btnArrowColor"
        btnArrowColor.Size = New Size(362, 58)
        btnArrowColor.TabIndex = 12
        btnArrowColor.Text = "btnArrowColor"
        btnArrowColor.UseVisualStyleBackColor = True
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(1090, 362)
        Label4.Name = "Label4"
        Label4.Size = New Size(253, 41)
        Label4.TabIndex = 13
        Label4.Text = "background color"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(1093, 434)
        Label5.Name = "Label5"
        Label5.Size = New Size(146, 41)
        Label5.TabIndex = 14
        Label5.Text = "Text color"
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(1093, 498)
        Label6.Name = "Label6"
        Label6.Size = New Size(182, 41)
        Label6.TabIndex = 15
        Label6.Text = "Border color"
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(1093, 562)
        Label7.Name = "Label7"
        Label7.Size = New Size(172, 41)
        Label7.TabIndex = 16
        Label7.Text = "Arrow color"
        ' 
        ' FormNoteEditor
        ' 
        AutoScaleDimensions = New SizeF(17F, 41F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1906, 745)
        ShowInTaskbar = False
        Controls.Add(Label7)
        Controls.Add(Label6)
        Controls.Add(Label5)
        Controls.Add(Label4)
        Controls.Add(btnArrowColor)
        Controls.Add(btnBorderColor)
        Controls.Add(btnTextColor)
        Controls.Add(btnBackgroundColor)
        Controls.Add(numFontSize)
        Controls.Add(lblFontSize)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(grpArrow)
        Controls.Add(txtText)
        Controls.Add(lblText)
        Controls.Add(txtTitle)
        Controls.Add(lblTitle)
        Name = "FormNoteEditor"
        Text = "Note Editor"
        grpArrow.ResumeLayout(False)
        grpArrow.PerformLayout()
        CType(numLineWidth, ComponentModel.ISupportInitialize).EndInit()
        CType(numArrowWidth, ComponentModel.ISupportInitialize).EndInit()
        CType(numArrowLength, ComponentModel.ISupportInitialize).EndInit()
        CType(numFontSize, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents txtTitle As TextBox
    Friend WithEvents lblText As Label
    Friend WithEvents txtText As TextBox
    Friend WithEvents grpArrow As GroupBox
    Friend WithEvents numArrowLength As NumericUpDown
    Friend WithEvents numLineWidth As NumericUpDown
    Friend WithEvents numArrowWidth As NumericUpDown
    Friend WithEvents Label3 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblFontSize As Label
    Friend WithEvents numFontSize As NumericUpDown
    Friend WithEvents btnBackgroundColor As Button
    Friend WithEvents btnTextColor As Button
    Friend WithEvents btnBorderColor As Button
    Friend WithEvents btnArrowColor As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
End Class
