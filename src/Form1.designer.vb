Partial Class Form1
    Inherits System.Windows.Forms.Form

    'REQUIRED BY THE WINDOWS FORM DESIGNER
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.pnlScrollContainer = New Panel()
        Me.btnToolSelect = New Button()
        Me.btnToolPan = New Button()
        Me.btnToolNote = New Button()
        Me.btnToolText = New Button()
        Me.btnToolLine = New Button()
        Me.btnToolArrow = New Button()
        Me.btnToolRectangle = New Button()
        Me.btnToolImage = New Button()
        Me.lblPropertiesTitle = New Label()
        Me.lblLineColor = New Label()
        Me.lblLineWidth = New Label()
        Me.nudLineWidth = New NumericUpDown()
        Me.lblArrowHeadLength = New Label()
        Me.nudArrowHeadLength = New NumericUpDown()
        Me.lblArrowHeadWidth = New Label()
        Me.nudArrowHeadWidth = New NumericUpDown()
        Me.tsMain = New ToolStrip()
        Me.tsbOpen = New ToolStripButton()
        Me.tsbSave = New ToolStripButton()
        Me.tsbSaveAs = New ToolStripButton()
        Me.tsbExport = New ToolStripButton()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.tsbUndo = New ToolStripButton()
        Me.tsbRedo = New ToolStripButton()
        Me.ToolStripSeparator2 = New ToolStripSeparator()
        Me.tsbZoomOut = New ToolStripButton()
        Me.tslblZoom = New ToolStripLabel()
        Me.tsbZoomIn = New ToolStripButton()
        Me.ToolStripSeparator3 = New ToolStripSeparator()
        Me.tsbRotate = New ToolStripButton()
        Me.pnlToolbox = New Panel()
        Me.pnlProperties = New Panel()
        Me.chkUnderline = New CheckBox()
        Me.pnlPropertiesSeparator5 = New Panel()
        Me.pnlPropertiesSeparator4 = New Panel()
        Me.pnlPropertiesSeparator3 = New Panel()
        Me.cboFontFamily = New ComboBox()
        Me.nudTextBorderWidth = New NumericUpDown()
        Me.lblTextBorderWidth = New Label()
        Me.btnTextBorderColor = New Button()
        Me.lblTextBorderColor = New Label()
        Me.chkTextBorder = New CheckBox()
        Me.btnTextColor = New Button()
        Me.lblTextColor = New Label()
        Me.chkItalic = New CheckBox()
        Me.chkBold = New CheckBox()
        Me.nudFontSize = New NumericUpDown()
        Me.lblFontSize = New Label()
        Me.lblFontFamily = New Label()
        Me.nudFillOpacity = New NumericUpDown()
        Me.lblFillOpacity = New Label()
        Me.chkNoFill = New CheckBox()
        Me.btnFillColor = New Button()
        Me.lblFillColor = New Label()
        Me.pnlPropertiesSeparator2 = New Panel()
        Me.pnlPropertiesSeparator1 = New Panel()
        Me.btnLineColor = New Button()
        Me.pnlTop = New Panel()
        CType(Me.nudLineWidth, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudArrowHeadLength, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudArrowHeadWidth, ComponentModel.ISupportInitialize).BeginInit()
        Me.tsMain.SuspendLayout()
        Me.pnlToolbox.SuspendLayout()
        Me.pnlProperties.SuspendLayout()
        CType(Me.nudTextBorderWidth, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFontSize, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFillOpacity, ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlScrollContainer
        '
        Me.pnlScrollContainer.AutoScroll = True
        Me.pnlScrollContainer.BackColor = SystemColors.GradientInactiveCaption
        Me.pnlScrollContainer.Dock = DockStyle.Fill
        Me.pnlScrollContainer.Location = New Point(347, 154)
        Me.pnlScrollContainer.Name = "pnlScrollContainer"
        Me.pnlScrollContainer.Size = New Size(2486, 1168)
        Me.pnlScrollContainer.TabIndex = 12
        '
        'btnToolSelect
        '
        Me.btnToolSelect.Image = My.Resources.Resources.Select1
        Me.btnToolSelect.Location = New Point(12, 21)
        Me.btnToolSelect.Name = "btnToolSelect"
        Me.btnToolSelect.Size = New Size(188, 58)
        Me.btnToolSelect.TabIndex = 25
        Me.btnToolSelect.UseVisualStyleBackColor = True
        '
        'btnToolPan
        '
        Me.btnToolPan.Image = My.Resources.Resources.PanTool
        Me.btnToolPan.Location = New Point(12, 85)
        Me.btnToolPan.Name = "btnToolPan"
        Me.btnToolPan.Size = New Size(188, 58)
        Me.btnToolPan.TabIndex = 0
        Me.btnToolPan.UseVisualStyleBackColor = True
        '
        'btnToolNote
        '
        Me.btnToolNote.Image = My.Resources.Resources.Note
        Me.btnToolNote.Location = New Point(12, 149)
        Me.btnToolNote.Name = "btnToolNote"
        Me.btnToolNote.Size = New Size(188, 58)
        Me.btnToolNote.TabIndex = 0
        Me.btnToolNote.UseVisualStyleBackColor = True
        '
        'btnToolText
        '
        Me.btnToolText.Image = My.Resources.Resources.TextBox
        Me.btnToolText.Location = New Point(12, 213)
        Me.btnToolText.Name = "btnToolText"
        Me.btnToolText.Size = New Size(188, 58)
        Me.btnToolText.TabIndex = 0
        Me.btnToolText.UseVisualStyleBackColor = True
        '
        'btnToolLine
        '
        Me.btnToolLine.Image = My.Resources.Resources.AddLine
        Me.btnToolLine.Location = New Point(12, 277)
        Me.btnToolLine.Name = "btnToolLine"
        Me.btnToolLine.Size = New Size(188, 58)
        Me.btnToolLine.TabIndex = 0
        Me.btnToolLine.UseVisualStyleBackColor = True
        '
        'btnToolArrow
        '
        Me.btnToolArrow.Image = My.Resources.Resources.AddArrow
        Me.btnToolArrow.Location = New Point(12, 341)
        Me.btnToolArrow.Name = "btnToolArrow"
        Me.btnToolArrow.Size = New Size(188, 58)
        Me.btnToolArrow.TabIndex = 0
        Me.btnToolArrow.UseVisualStyleBackColor = True
        '
        'btnToolRectangle
        '
        Me.btnToolRectangle.Image = My.Resources.Resources.Rectangle
        Me.btnToolRectangle.Location = New Point(12, 405)
        Me.btnToolRectangle.Name = "btnToolRectangle"
        Me.btnToolRectangle.Size = New Size(188, 58)
        Me.btnToolRectangle.TabIndex = 0
        Me.btnToolRectangle.UseVisualStyleBackColor = True
        '
        'btnToolImage
        '
        Me.btnToolImage.Image = My.Resources.Resources.Image
        Me.btnToolImage.Location = New Point(12, 469)
        Me.btnToolImage.Name = "btnToolImage"
        Me.btnToolImage.Size = New Size(188, 58)
        Me.btnToolImage.TabIndex = 0
        Me.btnToolImage.UseVisualStyleBackColor = True
        '
        'lblPropertiesTitle
        '
        Me.lblPropertiesTitle.AutoSize = True
        Me.lblPropertiesTitle.Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)
        Me.lblPropertiesTitle.Location = New Point(22, 4)
        Me.lblPropertiesTitle.Name = "lblPropertiesTitle"
        Me.lblPropertiesTitle.Size = New Size(110, 41)
        Me.lblPropertiesTitle.TabIndex = 0
        Me.lblPropertiesTitle.Text = "Label1"
        '
        'lblLineColor
        '
        Me.lblLineColor.AutoSize = True
        Me.lblLineColor.Location = New Point(195, 3)
        Me.lblLineColor.Name = "lblLineColor"
        Me.lblLineColor.Size = New Size(90, 41)
        Me.lblLineColor.TabIndex = 0
        Me.lblLineColor.Text = "Color"
        '
        'lblLineWidth
        '
        Me.lblLineWidth.AutoSize = True
        Me.lblLineWidth.Location = New Point(389, 7)
        Me.lblLineWidth.Name = "lblLineWidth"
        Me.lblLineWidth.Size = New Size(98, 41)
        Me.lblLineWidth.TabIndex = 1
        Me.lblLineWidth.Text = "Width"
        '
        'nudLineWidth
        '
        Me.nudLineWidth.DecimalPlaces = 1
        Me.nudLineWidth.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudLineWidth.Location = New Point(493, 4)
        Me.nudLineWidth.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudLineWidth.Minimum = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudLineWidth.Name = "nudLineWidth"
        Me.nudLineWidth.Size = New Size(100, 47)
        Me.nudLineWidth.TabIndex = 2
        Me.nudLineWidth.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'lblArrowHeadLength
        '
        Me.lblArrowHeadLength.AutoSize = True
        Me.lblArrowHeadLength.Location = New Point(638, 3)
        Me.lblArrowHeadLength.Name = "lblArrowHeadLength"
        Me.lblArrowHeadLength.Size = New Size(188, 41)
        Me.lblArrowHeadLength.TabIndex = 3
        Me.lblArrowHeadLength.Text = "Head Length"
        '
        'nudArrowHeadLength
        '
        Me.nudArrowHeadLength.DecimalPlaces = 1
        Me.nudArrowHeadLength.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudArrowHeadLength.Location = New Point(822, 4)
        Me.nudArrowHeadLength.Maximum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudArrowHeadLength.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudArrowHeadLength.Name = "nudArrowHeadLength"
        Me.nudArrowHeadLength.Size = New Size(100, 47)
        Me.nudArrowHeadLength.TabIndex = 4
        Me.nudArrowHeadLength.Value = New Decimal(New Integer() {12, 0, 0, 0})
        '
        'lblArrowHeadWidth
        '
        Me.lblArrowHeadWidth.AutoSize = True
        Me.lblArrowHeadWidth.Location = New Point(951, 7)
        Me.lblArrowHeadWidth.Name = "lblArrowHeadWidth"
        Me.lblArrowHeadWidth.Size = New Size(176, 41)
        Me.lblArrowHeadWidth.TabIndex = 5
        Me.lblArrowHeadWidth.Text = "Head Width"
        '
        'nudArrowHeadWidth
        '
        Me.nudArrowHeadWidth.DecimalPlaces = 1
        Me.nudArrowHeadWidth.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudArrowHeadWidth.Location = New Point(1133, 3)
        Me.nudArrowHeadWidth.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.nudArrowHeadWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudArrowHeadWidth.Name = "nudArrowHeadWidth"
        Me.nudArrowHeadWidth.Size = New Size(100, 47)
        Me.nudArrowHeadWidth.TabIndex = 6
        Me.nudArrowHeadWidth.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'tsMain
        '
        Me.tsMain.Dock = DockStyle.Fill
        Me.tsMain.ImageScalingSize = New Size(40, 40)
        Me.tsMain.Items.AddRange(New ToolStripItem() {Me.tsbOpen, Me.tsbSave, Me.tsbSaveAs, Me.tsbExport, Me.ToolStripSeparator1, Me.tsbUndo, Me.tsbRedo, Me.ToolStripSeparator2, Me.tsbZoomOut, Me.tslblZoom, Me.tsbZoomIn, Me.ToolStripSeparator3, Me.tsbRotate})
        Me.tsMain.Location = New Point(0, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.Size = New Size(2833, 52)
        Me.tsMain.TabIndex = 26
        Me.tsMain.Text = "ToolStrip1"
        '
        'tsbOpen
        '
        Me.tsbOpen.Image = My.Resources.Resources.OpenFile
        Me.tsbOpen.ImageTransparentColor = Color.Magenta
        Me.tsbOpen.Name = "tsbOpen"
        Me.tsbOpen.Size = New Size(136, 45)
        Me.tsbOpen.Text = "Open"
        '
        'tsbSave
        '
        Me.tsbSave.Image = My.Resources.Resources.Save
        Me.tsbSave.ImageTransparentColor = Color.Magenta
        Me.tsbSave.Name = "tsbSave"
        Me.tsbSave.Size = New Size(123, 45)
        Me.tsbSave.Text = "Save"
        '
        'tsbSaveAs
        '
        Me.tsbSaveAs.Image = My.Resources.Resources.SaveAs
        Me.tsbSaveAs.ImageTransparentColor = Color.Magenta
        Me.tsbSaveAs.Name = "tsbSaveAs"
        Me.tsbSaveAs.Size = New Size(163, 45)
        Me.tsbSaveAs.Text = "Save As"
        '
        'tsbExport
        '
        Me.tsbExport.Image = My.Resources.Resources.ExportData
        Me.tsbExport.ImageTransparentColor = Color.Magenta
        Me.tsbExport.Name = "tsbExport"
        Me.tsbExport.Size = New Size(147, 45)
        Me.tsbExport.Text = "Export"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.AutoSize = False
        Me.ToolStripSeparator1.BackColor = Color.Red
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New Size(15, 52)
        '
        'tsbUndo
        '
        Me.tsbUndo.Image = My.Resources.Resources.Undo
        Me.tsbUndo.ImageTransparentColor = Color.Magenta
        Me.tsbUndo.Name = "tsbUndo"
        Me.tsbUndo.Size = New Size(136, 45)
        Me.tsbUndo.Text = "Undo"
        '
        'tsbRedo
        '
        Me.tsbRedo.Image = My.Resources.Resources.Redo
        Me.tsbRedo.ImageTransparentColor = Color.Magenta
        Me.tsbRedo.Name = "tsbRedo"
        Me.tsbRedo.Size = New Size(131, 45)
        Me.tsbRedo.Text = "Redo"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New Size(6, 52)
        '
        'tsbZoomOut
        '
        Me.tsbZoomOut.AutoSize = False
        Me.tsbZoomOut.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.tsbZoomOut.Image = CType(resources.GetObject("tsbZoomOut.Image"), Image)
        Me.tsbZoomOut.ImageTransparentColor = Color.Magenta
        Me.tsbZoomOut.Name = "tsbZoomOut"
        Me.tsbZoomOut.Size = New Size(46, 45)
        Me.tsbZoomOut.Text = "Zoom Out"
        '
        'tslblZoom
        '
        Me.tslblZoom.AutoSize = False
        Me.tslblZoom.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.tslblZoom.Name = "tslblZoom"
        Me.tslblZoom.Padding = New Padding(2, 0, 2, 0)
        Me.tslblZoom.Size = New Size(120, 45)
        '
        'tsbZoomIn
        '
        Me.tsbZoomIn.AutoSize = False
        Me.tsbZoomIn.DisplayStyle = ToolStripItemDisplayStyle.Text
        Me.tsbZoomIn.Image = CType(resources.GetObject("tsbZoomIn.Image"), Image)
        Me.tsbZoomIn.ImageTransparentColor = Color.Magenta
        Me.tsbZoomIn.Name = "tsbZoomIn"
        Me.tsbZoomIn.Size = New Size(46, 45)
        Me.tsbZoomIn.Text = "Zoom In"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New Size(6, 52)
        '
        'tsbRotate
        '
        Me.tsbRotate.Image = My.Resources.Resources.RotateRight
        Me.tsbRotate.ImageTransparentColor = Color.Magenta
        Me.tsbRotate.Name = "tsbRotate"
        Me.tsbRotate.Size = New Size(148, 45)
        Me.tsbRotate.Text = "Rotate"
        '
        'pnlToolbox
        '
        Me.pnlToolbox.BackColor = SystemColors.Control
        Me.pnlToolbox.Controls.Add(Me.btnToolImage)
        Me.pnlToolbox.Controls.Add(Me.btnToolSelect)
        Me.pnlToolbox.Controls.Add(Me.btnToolRectangle)
        Me.pnlToolbox.Controls.Add(Me.btnToolPan)
        Me.pnlToolbox.Controls.Add(Me.btnToolArrow)
        Me.pnlToolbox.Controls.Add(Me.btnToolNote)
        Me.pnlToolbox.Controls.Add(Me.btnToolLine)
        Me.pnlToolbox.Controls.Add(Me.btnToolText)
        Me.pnlToolbox.Dock = DockStyle.Left
        Me.pnlToolbox.Location = New Point(0, 154)
        Me.pnlToolbox.Name = "pnlToolbox"
        Me.pnlToolbox.Size = New Size(347, 1168)
        Me.pnlToolbox.TabIndex = 13
        '
        'pnlProperties
        '
        Me.pnlProperties.BackColor = Color.Azure
        Me.pnlProperties.BorderStyle = BorderStyle.FixedSingle
        Me.pnlProperties.Controls.Add(Me.chkUnderline)
        Me.pnlProperties.Controls.Add(Me.pnlPropertiesSeparator5)
        Me.pnlProperties.Controls.Add(Me.pnlPropertiesSeparator4)
        Me.pnlProperties.Controls.Add(Me.pnlPropertiesSeparator3)
        Me.pnlProperties.Controls.Add(Me.cboFontFamily)
        Me.pnlProperties.Controls.Add(Me.nudTextBorderWidth)
        Me.pnlProperties.Controls.Add(Me.lblTextBorderWidth)
        Me.pnlProperties.Controls.Add(Me.btnTextBorderColor)
        Me.pnlProperties.Controls.Add(Me.lblTextBorderColor)
        Me.pnlProperties.Controls.Add(Me.chkTextBorder)
        Me.pnlProperties.Controls.Add(Me.btnTextColor)
        Me.pnlProperties.Controls.Add(Me.lblTextColor)
        Me.pnlProperties.Controls.Add(Me.chkItalic)
        Me.pnlProperties.Controls.Add(Me.chkBold)
        Me.pnlProperties.Controls.Add(Me.nudFontSize)
        Me.pnlProperties.Controls.Add(Me.lblFontSize)
        Me.pnlProperties.Controls.Add(Me.lblFontFamily)
        Me.pnlProperties.Controls.Add(Me.nudFillOpacity)
        Me.pnlProperties.Controls.Add(Me.lblFillOpacity)
        Me.pnlProperties.Controls.Add(Me.chkNoFill)
        Me.pnlProperties.Controls.Add(Me.btnFillColor)
        Me.pnlProperties.Controls.Add(Me.lblFillColor)
        Me.pnlProperties.Controls.Add(Me.pnlPropertiesSeparator2)
        Me.pnlProperties.Controls.Add(Me.pnlPropertiesSeparator1)
        Me.pnlProperties.Controls.Add(Me.lblLineColor)
        Me.pnlProperties.Controls.Add(Me.lblPropertiesTitle)
        Me.pnlProperties.Controls.Add(Me.btnLineColor)
        Me.pnlProperties.Controls.Add(Me.nudArrowHeadWidth)
        Me.pnlProperties.Controls.Add(Me.lblArrowHeadWidth)
        Me.pnlProperties.Controls.Add(Me.nudArrowHeadLength)
        Me.pnlProperties.Controls.Add(Me.lblArrowHeadLength)
        Me.pnlProperties.Controls.Add(Me.nudLineWidth)
        Me.pnlProperties.Controls.Add(Me.lblLineWidth)
        Me.pnlProperties.Dock = DockStyle.Top
        Me.pnlProperties.Location = New Point(0, 52)
        Me.pnlProperties.Name = "pnlProperties"
        Me.pnlProperties.Size = New Size(2833, 102)
        Me.pnlProperties.TabIndex = 27
        '
        'chkUnderline
        '
        Me.chkUnderline.AutoSize = True
        Me.chkUnderline.Location = New Point(1360, 54)
        Me.chkUnderline.Name = "chkUnderline"
        Me.chkUnderline.Size = New Size(185, 45)
        Me.chkUnderline.TabIndex = 30
        Me.chkUnderline.Text = "Underline"
        Me.chkUnderline.UseVisualStyleBackColor = True
        '
        'pnlPropertiesSeparator5
        '
        Me.pnlPropertiesSeparator5.BackColor = Color.Black
        Me.pnlPropertiesSeparator5.Location = New Point(2074, 7)
        Me.pnlPropertiesSeparator5.Name = "pnlPropertiesSeparator5"
        Me.pnlPropertiesSeparator5.Size = New Size(2, 44)
        Me.pnlPropertiesSeparator5.TabIndex = 29
        '
        'pnlPropertiesSeparator4
        '
        Me.pnlPropertiesSeparator4.BackColor = Color.Black
        Me.pnlPropertiesSeparator4.Location = New Point(1255, 7)
        Me.pnlPropertiesSeparator4.Name = "pnlPropertiesSeparator4"
        Me.pnlPropertiesSeparator4.Size = New Size(2, 44)
        Me.pnlPropertiesSeparator4.TabIndex = 28
        '
        'pnlPropertiesSeparator3
        '
        Me.pnlPropertiesSeparator3.BackColor = Color.Black
        Me.pnlPropertiesSeparator3.Location = New Point(943, 7)
        Me.pnlPropertiesSeparator3.Name = "pnlPropertiesSeparator3"
        Me.pnlPropertiesSeparator3.Size = New Size(2, 44)
        Me.pnlPropertiesSeparator3.TabIndex = 27
        '
        'cboFontFamily
        '
        Me.cboFontFamily.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cboFontFamily.Font = New Font("Segoe UI", 8.1F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Me.cboFontFamily.FormattingEnabled = True
        Me.cboFontFamily.ItemHeight = 37
        Me.cboFontFamily.Location = New Point(288, 51)
        Me.cboFontFamily.Name = "cboFontFamily"
        Me.cboFontFamily.Size = New Size(479, 45)
        Me.cboFontFamily.TabIndex = 15
        '
        'nudTextBorderWidth
        '
        Me.nudTextBorderWidth.DecimalPlaces = 1
        Me.nudTextBorderWidth.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nudTextBorderWidth.Location = New Point(2664, 48)
        Me.nudTextBorderWidth.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudTextBorderWidth.Name = "nudTextBorderWidth"
        Me.nudTextBorderWidth.Size = New Size(105, 47)
        Me.nudTextBorderWidth.TabIndex = 26
        '
        'lblTextBorderWidth
        '
        Me.lblTextBorderWidth.AutoSize = True
        Me.lblTextBorderWidth.Location = New Point(2478, 51)
        Me.lblTextBorderWidth.Name = "lblTextBorderWidth"
        Me.lblTextBorderWidth.Size = New Size(189, 41)
        Me.lblTextBorderWidth.TabIndex = 25
        Me.lblTextBorderWidth.Text = "Border width"
        '
        'btnTextBorderColor
        '
        Me.btnTextBorderColor.Location = New Point(2231, 53)
        Me.btnTextBorderColor.Name = "btnTextBorderColor"
        Me.btnTextBorderColor.Size = New Size(196, 49)
        Me.btnTextBorderColor.TabIndex = 24
        Me.btnTextBorderColor.Text = "Border color"
        Me.btnTextBorderColor.UseVisualStyleBackColor = True
        '
        'lblTextBorderColor
        '
        Me.lblTextBorderColor.AutoSize = True
        Me.lblTextBorderColor.Location = New Point(2043, 57)
        Me.lblTextBorderColor.Name = "lblTextBorderColor"
        Me.lblTextBorderColor.Size = New Size(182, 41)
        Me.lblTextBorderColor.TabIndex = 23
        Me.lblTextBorderColor.Text = "Border color"
        '
        'chkTextBorder
        '
        Me.chkTextBorder.AutoSize = True
        Me.chkTextBorder.Location = New Point(1877, 50)
        Me.chkTextBorder.Name = "chkTextBorder"
        Me.chkTextBorder.Size = New Size(145, 45)
        Me.chkTextBorder.TabIndex = 22
        Me.chkTextBorder.Text = "Border"
        Me.chkTextBorder.UseVisualStyleBackColor = True
        '
        'btnTextColor
        '
        Me.btnTextColor.Location = New Point(1672, 52)
        Me.btnTextColor.Name = "btnTextColor"
        Me.btnTextColor.Size = New Size(188, 47)
        Me.btnTextColor.TabIndex = 21
        Me.btnTextColor.Text = "Text color"
        Me.btnTextColor.UseVisualStyleBackColor = True
        '
        'lblTextColor
        '
        Me.lblTextColor.AutoSize = True
        Me.lblTextColor.Location = New Point(1520, 55)
        Me.lblTextColor.Name = "lblTextColor"
        Me.lblTextColor.Size = New Size(146, 41)
        Me.lblTextColor.TabIndex = 20
        Me.lblTextColor.Text = "Text color"
        '
        'chkItalic
        '
        Me.chkItalic.AutoSize = True
        Me.chkItalic.Location = New Point(1237, 56)
        Me.chkItalic.Name = "chkItalic"
        Me.chkItalic.Size = New Size(117, 45)
        Me.chkItalic.TabIndex = 19
        Me.chkItalic.Text = "Italic"
        Me.chkItalic.UseVisualStyleBackColor = True
        '
        'chkBold
        '
        Me.chkBold.AutoSize = True
        Me.chkBold.Location = New Point(1105, 55)
        Me.chkBold.Name = "chkBold"
        Me.chkBold.Size = New Size(116, 45)
        Me.chkBold.TabIndex = 18
        Me.chkBold.Text = "Bold"
        Me.chkBold.UseVisualStyleBackColor = True
        '
        'nudFontSize
        '
        Me.nudFontSize.DecimalPlaces = 1
        Me.nudFontSize.Location = New Point(915, 53)
        Me.nudFontSize.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudFontSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudFontSize.Name = "nudFontSize"
        Me.nudFontSize.Size = New Size(103, 47)
        Me.nudFontSize.TabIndex = 17
        Me.nudFontSize.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblFontSize
        '
        Me.lblFontSize.AutoSize = True
        Me.lblFontSize.Location = New Point(813, 57)
        Me.lblFontSize.Name = "lblFontSize"
        Me.lblFontSize.Size = New Size(71, 41)
        Me.lblFontSize.TabIndex = 16
        Me.lblFontSize.Text = "Size"
        '
        'lblFontFamily
        '
        Me.lblFontFamily.AutoSize = True
        Me.lblFontFamily.Location = New Point(195, 61)
        Me.lblFontFamily.Name = "lblFontFamily"
        Me.lblFontFamily.Size = New Size(78, 41)
        Me.lblFontFamily.TabIndex = 14
        Me.lblFontFamily.Text = "Font"
        '
        'nudFillOpacity
        '
        Me.nudFillOpacity.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudFillOpacity.Location = New Point(1877, 1)
        Me.nudFillOpacity.Name = "nudFillOpacity"
        Me.nudFillOpacity.Size = New Size(91, 47)
        Me.nudFillOpacity.TabIndex = 13
        Me.nudFillOpacity.Value = New Decimal(New Integer() {25, 0, 0, 0})
        '
        'lblFillOpacity
        '
        Me.lblFillOpacity.AutoSize = True
        Me.lblFillOpacity.Location = New Point(1740, 7)
        Me.lblFillOpacity.Name = "lblFillOpacity"
        Me.lblFillOpacity.Size = New Size(120, 41)
        Me.lblFillOpacity.TabIndex = 12
        Me.lblFillOpacity.Text = "Opacity"
        '
        'chkNoFill
        '
        Me.chkNoFill.AutoSize = True
        Me.chkNoFill.Location = New Point(1539, 2)
        Me.chkNoFill.Name = "chkNoFill"
        Me.chkNoFill.Size = New Size(140, 45)
        Me.chkNoFill.TabIndex = 11
        Me.chkNoFill.Text = "No Fill"
        Me.chkNoFill.UseVisualStyleBackColor = True
        '
        'btnFillColor
        '
        Me.btnFillColor.Location = New Point(1426, 5)
        Me.btnFillColor.Name = "btnFillColor"
        Me.btnFillColor.Size = New Size(69, 39)
        Me.btnFillColor.TabIndex = 10
        Me.btnFillColor.Text = "Button1"
        Me.btnFillColor.UseVisualStyleBackColor = True
        '
        'lblFillColor
        '
        Me.lblFillColor.AutoSize = True
        Me.lblFillColor.Location = New Point(1269, 2)
        Me.lblFillColor.Name = "lblFillColor"
        Me.lblFillColor.Size = New Size(134, 41)
        Me.lblFillColor.TabIndex = 9
        Me.lblFillColor.Text = "Fill Color"
        '
        'pnlPropertiesSeparator2
        '
        Me.pnlPropertiesSeparator2.BackColor = Color.Black
        Me.pnlPropertiesSeparator2.Location = New Point(614, 5)
        Me.pnlPropertiesSeparator2.Name = "pnlPropertiesSeparator2"
        Me.pnlPropertiesSeparator2.Size = New Size(2, 44)
        Me.pnlPropertiesSeparator2.TabIndex = 8
        '
        'pnlPropertiesSeparator1
        '
        Me.pnlPropertiesSeparator1.BackColor = Color.Black
        Me.pnlPropertiesSeparator1.Location = New Point(178, 5)
        Me.pnlPropertiesSeparator1.Name = "pnlPropertiesSeparator1"
        Me.pnlPropertiesSeparator1.Size = New Size(4, 44)
        Me.pnlPropertiesSeparator1.TabIndex = 7
        '
        'btnLineColor
        '
        Me.btnLineColor.BackColor = Color.Black
        Me.btnLineColor.FlatStyle = FlatStyle.Flat
        Me.btnLineColor.Location = New Point(313, 7)
        Me.btnLineColor.Name = "btnLineColor"
        Me.btnLineColor.Size = New Size(34, 42)
        Me.btnLineColor.TabIndex = 1
        Me.btnLineColor.UseVisualStyleBackColor = False
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.tsMain)
        Me.pnlTop.Dock = DockStyle.Top
        Me.pnlTop.Location = New Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New Size(2833, 52)
        Me.pnlTop.TabIndex = 29
        '
        'Form1
        '
        Me.AutoScaleDimensions = New SizeF(17.0!, 41.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(2833, 1322)
        Me.Controls.Add(Me.pnlScrollContainer)
        Me.Controls.Add(Me.pnlToolbox)
        Me.Controls.Add(Me.pnlProperties)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "Form1"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.WindowState = FormWindowState.Maximized
        Me.Text = "Form1"
        CType(Me.nudLineWidth, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudArrowHeadLength, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudArrowHeadWidth, ComponentModel.ISupportInitialize).EndInit()
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.pnlToolbox.ResumeLayout(False)
        Me.pnlProperties.ResumeLayout(False)
        Me.pnlProperties.PerformLayout()
        CType(Me.nudTextBorderWidth, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFontSize, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFillOpacity, ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
