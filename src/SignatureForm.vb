' Lets the user make a signature in one of three ways, one per tab: freehand strokes on the nested
' SignaturePad, a typed name drawn in an installed script font, or a loaded image run through
' SignatureStore.RemoveBackground using the slider value. Each way has a render function that
' returns a new Bitmap, or Nothing when there is nothing to save. The previews call it on every
' change and dispose the image they replace. OnSave picks the render function by the selected tab
' index, turns the bitmap into PNG bytes in _result and closes with OK. The form owns the loaded
' source image and both preview images, and disposes them when it closes.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Dialog to create a signature: draw with the mouse, type a name in a script
''' font, or pick an image (for example a scan). The result comes back as PNG
''' bytes via <see cref="SignaturePng"/>.
''' </summary>
Public Class SignatureForm

    ''' <summary>Script-style fonts that give a handwriting feel when found installed.</summary>
    Private Shared ReadOnly ScriptFonts As String() =
        {"Segoe Script", "Lucida Handwriting", "Brush Script MT", "Freestyle Script",
         "Mistral", "Ink Free", "Kristen ITC", "Edwardian Script ITC", "Vladimir Script",
         "Segoe Print"}

    ''' <summary>
    ''' Decoded copy of the chosen file, kept so that moving the slider can re-render without
    ''' reading the file again; LoadImage replaces and disposes it, and it is disposed on close.
    ''' </summary>
    Private _loadedImage As Image = Nothing

    ''' <summary>
    ''' Only OnSave sets this, right before closing with OK, so it stays Nothing when the dialog is
    ''' cancelled or closed another way.
    ''' </summary>
    Private _result As Byte() = Nothing

    ''' <summary>The name typed in the dialog.</summary>
    Public ReadOnly Property SignatureName As String
        Get
            ' Trimmed, so a name of only spaces comes back as an empty string.
            Return txtName.Text.Trim()
        End Get
    End Property

    ''' <summary>The signature as PNG bytes, or Nothing if the dialog was cancelled.</summary>
    Public ReadOnly Property SignaturePng As Byte()
        Get
            Return _result
        End Get
    End Property

    ''' <summary>
    ''' The font is applied before anything else because every size below is derived from
    ''' Me.Font.Height; for example, a height of 15 gives pad 5 and a drawing area of 450 by 150.
    ''' </summary>
    Public Sub New(Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Me.Font = baseFont
        Text = Localization.Pick("New Signature", "Nieuwe handtekening")
        ' One third of the font height, at least 4: a height of 9 gives 3, which is raised to 4.
        Dim pad As Integer = Math.Max(4, Me.Font.Height \ 3)

        DialogStyle.SetupDialogWindow(Me)

        Dim area As Integer = Me.Font.Height * 30
        Dim areaHeight As Integer = Me.Font.Height * 10

        ' --- Name -------------------------------------------------------
        txtName.Width = Me.Font.Height * 16
        txtName.Text = Localization.Pick("Signature", "Handtekening")

        ' --- Draw tab ----------------------------------------------------
        tabDraw.Text = Localization.Pick("Draw", "Tekenen")
        tabDraw.BackColor = Color.White
        tabDraw.Padding = New Padding(pad * 2)

        ' The local Integer pad hides the field of the same name inside this constructor, so the
        ' drawing control must be reached as Me.pad, also inside the lambdas below.
        Me.pad = New SignaturePad()
        Me.pad.Size = New Size(area, areaHeight)
        Me.pad.Margin = New Padding(0, 0, 0, pad)

        btnClear = New Button With {.Text = Localization.Pick("Clear", "Wissen"), .AutoSize = True, .FlatStyle = FlatStyle.System}
        AddHandler btnClear.Click, Sub() Me.pad.Clear()

        cboInk = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboInk.Items.AddRange({Localization.Pick("Black", "Zwart"), Localization.Pick("Blue", "Blauw")})
        ' InkColor() tests for index 1, so the item order Black, Blue matters; Blue is the
        ' default.
        cboInk.SelectedIndex = 1
        AddHandler cboInk.SelectedIndexChanged, Sub() Me.pad.InkColor = InkColor()
        ' Applied once by hand because SelectedIndex was set before the handler was attached; the
        ' pad reads InkColor every time it draws, so old and new strokes both use the current
        ' colour.
        Me.pad.InkColor = InkColor()

        Dim drawLayout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False}
        drawLayout.Controls.Add(New Label With {.AutoSize = True,
                                                .Text = Localization.Pick("Sign with the mouse, a pen or the touchpad:", "Zet uw handtekening met de muis, een pen of het touchpad:"),
                                                .Margin = New Padding(0, 0, 0, pad)})
        drawLayout.Controls.Add(Me.pad)

        Dim drawToolbar As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        drawToolbar.Controls.Add(btnClear)
        drawToolbar.Controls.Add(New Label With {.AutoSize = True, .Text = Localization.Pick("Ink:", "Inkt:"),
                                                 .Margin = New Padding(pad * 4, pad + 2, pad, 0)})
        drawToolbar.Controls.Add(cboInk)
        drawLayout.Controls.Add(drawToolbar)
        tabDraw.Controls.Add(drawLayout)

        ' --- Type tab ----------------------------------------------------
        tabType.Text = Localization.Pick("Type", "Typen")
        tabType.BackColor = Color.White
        tabType.Padding = New Padding(pad * 2)

        txtTyped = New TextBox With {.Width = txtName.Width}
        AddHandler txtTyped.TextChanged, Sub() UpdateTypedPreview()

        cboFont = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' The installed names go into a case-insensitive set, so a family whose name differs only
        ' in case still counts as found.
        Using fonts As New System.Drawing.Text.InstalledFontCollection()
            Dim installed As New HashSet(Of String)(fonts.Families.Select(Function(f) f.Name),
                                                    StringComparer.OrdinalIgnoreCase)
            ' Walking ScriptFonts in order keeps its order in the list, so the first installed
            ' entry becomes the default choice.
            For Each script As String In ScriptFonts
                If installed.Contains(script) Then cboFont.Items.Add(script)
            Next
        End Using
        ' Fallback for when no listed script font is installed, so that SelectedIndex = 0 and the
        ' font lookup in RenderTyped always have an item.
        If cboFont.Items.Count = 0 Then cboFont.Items.Add("Times New Roman")
        cboFont.SelectedIndex = 0
        cboFont.Width = txtName.Width
        AddHandler cboFont.SelectedIndexChanged, Sub() UpdateTypedPreview()

        picTyped = New PictureBox With {.Size = New Size(area, areaHeight), .BackColor = Color.White,
                                        .BorderStyle = BorderStyle.FixedSingle,
                                        .SizeMode = PictureBoxSizeMode.Zoom}

        Dim typeLayout = DialogStyle.CreateFieldTable(2)
        typeLayout.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Your name:", "Uw naam:"), pad), 0, 0)
        typeLayout.Controls.Add(txtTyped, 1, 0)
        typeLayout.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Font:", "Lettertype:"), pad), 0, 1)
        typeLayout.Controls.Add(cboFont, 1, 1)
        typeLayout.Controls.Add(picTyped, 0, 2)
        typeLayout.SetColumnSpan(picTyped, 2)
        DialogStyle.ApplyFieldMargins(typeLayout, pad)
        tabType.Controls.Add(typeLayout)

        ' --- Image tab ---------------------------------------------------
        tabImage.Text = Localization.Pick("Image", "Afbeelding")
        tabImage.BackColor = Color.White
        tabImage.Padding = New Padding(pad * 2)

        btnLoad = New Button With {.Text = Localization.Pick("Choose Image...", "Afbeelding kiezen..."),
                                   .AutoSize = True, .FlatStyle = FlatStyle.System}
        AddHandler btnLoad.Click, Sub() LoadImage()

        ' Slider range 100 to 250, starting at 200; each change re-runs the background removal on
        ' the kept image.
        trkThreshold = New TrackBar With {.Minimum = 100, .Maximum = 250, .Value = 200,
                                          .TickFrequency = 25, .Width = Me.Font.Height * 14}
        AddHandler trkThreshold.ValueChanged, Sub() UpdateImagePreview()

        picImage = New PictureBox With {.Size = New Size(area, areaHeight), .BackColor = Color.White,
                                        .BorderStyle = BorderStyle.FixedSingle,
                                        .SizeMode = PictureBoxSizeMode.Zoom}

        Dim imageLayout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False}
        imageLayout.Controls.Add(New Label With {.AutoSize = True,
                                                 .MaximumSize = New Size(area, 0),
                                                 .Text = Localization.Pick(
                                                     "A photo or scan of your signature on white paper. The white background becomes transparent.",
                                                     "Een foto of scan van uw handtekening op wit papier. De witte achtergrond wordt doorzichtig."),
                                                 .Margin = New Padding(0, 0, 0, pad)})
        imageLayout.Controls.Add(btnLoad)

        Dim thresholdRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        thresholdRow.Controls.Add(New Label With {.AutoSize = True,
                                                  .Text = Localization.Pick("Remove background:", "Achtergrond weghalen:"),
                                                  .Margin = New Padding(0, pad * 2, pad, 0)})
        thresholdRow.Controls.Add(trkThreshold)
        imageLayout.Controls.Add(thresholdRow)
        imageLayout.Controls.Add(picImage)

        tabImage.Controls.Add(imageLayout)

        ' --- Tabs and buttons -------------------------------------------
        tabs.TabPages.AddRange({tabDraw, tabType, tabImage})
        tabs.Size = New Size(area + pad * 10, areaHeight + Me.Font.Height * 9)

        Dim fields = DialogStyle.CreateFieldTable(2)
        fields.Controls.Add(DialogStyle.FieldLabel(Localization.Pick("Name:", "Naam:"), pad), 0, 0)
        fields.Controls.Add(txtName, 1, 0)
        fields.Controls.Add(tabs, 0, 1)
        fields.SetColumnSpan(tabs, 2)
        fields.Controls.Add(New Label With {.AutoSize = True, .MaximumSize = New Size(area, 0),
                                            .ForeColor = Color.FromArgb(100, 100, 100),
                                            .Text = Localization.Pick(
                                                "Saved on this computer only. This is a visible signature, not a digital certificate signature.",
                                                "Wordt alleen op deze computer bewaard. Dit is een zichtbare handtekening, geen digitale (certificaat)handtekening."),
                                            .Margin = New Padding(0, pad, 0, 0)}, 0, 2)
        ' The note label was created inline, so it is fetched back from its cell to let it span
        ' both columns.
        fields.SetColumnSpan(fields.GetControlFromPosition(0, 2), 2)
        DialogStyle.ApplyFieldMargins(fields, pad)

        btnAction = New Button With {.Text = Localization.Pick("Save", "Opslaan")}
        AddHandler btnAction.Click, AddressOf OnSave
        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(fields, pad),
                                            DialogStyle.CreateFooter(Me, btnAction, btnCancel, pad)))
        CancelButton = btnCancel
        ' Focus goes to the pad once the form is visible; the pad can take focus because it turns
        ' on ControlStyles.Selectable.
        AddHandler Shown, Sub() Me.pad.Focus()
    End Sub

    ''' <summary>
    ''' Releases the decoded source image and whatever the two previews still show.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If _loadedImage IsNot Nothing Then _loadedImage.Dispose()
        If Me.picTyped.Image IsNot Nothing Then Me.picTyped.Image.Dispose()
        If Me.picImage.Image IsNot Nothing Then Me.picImage.Image.Dispose()
    End Sub

    Private Function InkColor() As Color
        ' Dark blue for index 1, otherwise near-black.
        Return If(cboInk.SelectedIndex = 1, Color.FromArgb(20, 40, 140), Color.FromArgb(20, 20, 20))
    End Function

    ''' <summary>Draws the typed name as an image in the selected script font.</summary>
    Private Function RenderTyped() As Bitmap
        Dim typed As String = Me.txtTyped.Text.Trim()
        ' Empty or whitespace-only text gives Nothing: the preview is cleared and OnSave reports
        ' that there is no signature.
        If typed.Length = 0 Then Return Nothing

        ' Always a 96-pixel font, whatever the dialog font, so typed signatures come out at the
        ' same scale.
        Using typeFont As New Font(CStr(cboFont.SelectedItem), 96, GraphicsUnit.Pixel)
            Dim measured As Size = TextRenderer.MeasureText(typed, typeFont)
            ' The bitmap is 80 by 60 pixels larger than the measured text, and the text is drawn
            ' at 40,30, which leaves room on every side; for example, a measured 500 by 120 gives
            ' 580 by 180. The minimum of 10 keeps the size valid.
            Dim bmp As New Bitmap(Math.Max(10, measured.Width + 80), Math.Max(10, measured.Height + 60),
                                  PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                Using textBrush As New SolidBrush(InkColor())
                    g.DrawString(typed, typeFont, textBrush, 40, 30)
                End Using
            End Using
            ' The cropped bitmap is returned and the full-size one is disposed, so the crop has to
            ' be a separate bitmap.
            Dim cropped As Bitmap = SignatureStore.CropToContent(bmp, 6)
            bmp.Dispose()
            Return cropped
        End Using
    End Function

    Private Sub UpdateTypedPreview()
        ' The new image is set first and the old one is disposed after, so the PictureBox never
        ' shows a disposed image.
        Dim previous = Me.picTyped.Image
        Me.picTyped.Image = RenderTyped()
        If previous IsNot Nothing Then previous.Dispose()
    End Sub

    Private Sub LoadImage()
        ' The filter text passes through Localization.Tr, and the trailing pipe is trimmed off
        ' before use.
        Using dialog As New OpenFileDialog With {.Title = btnLoad.Text.Replace("...", ""),
                                                 .Filter = Localization.Tr("Images (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|").TrimEnd("|"c)}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The file is read into memory and then copied into a new Bitmap, so _loadedImage
                ' depends on neither the file nor the stream, both of which are released right
                ' away.
                Dim bytes As Byte() = File.ReadAllBytes(dialog.FileName)
                Using stream As New MemoryStream(bytes)
                    Using src As Image = Image.FromStream(stream)
                        ' The previous image is disposed only after the new file has decoded, so a
                        ' failed load keeps the old image and its preview.
                        If _loadedImage IsNot Nothing Then _loadedImage.Dispose()
                        _loadedImage = New Bitmap(src)
                    End Using
                End Using
                UpdateImagePreview()
            Catch ex As Exception
                ' Any read or decode error only shows a warning; the dialog stays open.
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Function RenderImage() As Bitmap
        If _loadedImage Is Nothing Then Return Nothing
        ' The background-removed bitmap is disposed once it has been cropped; only the cropped
        ' copy leaves this method.
        Using background = SignatureStore.RemoveBackground(_loadedImage, Me.trkThreshold.Value)
            Return SignatureStore.CropToContent(background, 6)
        End Using
    End Function

    Private Sub UpdateImagePreview()
        Dim previous = Me.picImage.Image
        Me.picImage.Image = RenderImage()
        If previous IsNot Nothing Then previous.Dispose()
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        Dim signature As Bitmap = Nothing
        ' The indexes follow the AddRange order of the tabs: 0 is Draw, 1 is Type, 2 is Image.
        Select Case tabs.SelectedIndex
            Case 0 : signature = Me.pad.RenderSignature()
            Case 1 : signature = RenderTyped()
            Case 2 : signature = RenderImage()
        End Select
        ' Nothing here means no strokes, no typed text or no image loaded, depending on the tab.
        If signature Is Nothing Then
            MessageBox.Show(Me, Localization.Pick(
                       "There is no signature yet.",
                       "Er is nog geen handtekening."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The bitmap is disposed once it has been encoded; only the PNG bytes are kept.
        Using signature
            _result = SignatureStore.ToPng(signature)
        End Using
        ' Setting DialogResult before Close is what makes the caller see OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>Drawing area: so-called strokes (lines) become a smooth signature.</summary>
    Private NotInheritable Class SignaturePad
        Inherits Control

        ''' <summary>
        ''' Each inner list is one stroke in pad pixel coordinates. While the button is down,
        ''' _current refers to the last list, so points added to it land in _strokes.
        ''' </summary>
        Private ReadOnly _strokes As New List(Of List(Of PointF))
        Private _current As List(Of PointF) = Nothing

        Public Property InkColor As Color = Color.Black

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
            Cursor = Cursors.Cross
            SetStyle(ControlStyles.Selectable, True)
        End Sub

        Public Sub Clear()
            _strokes.Clear()
            _current = Nothing
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button <> MouseButtons.Left Then Return
            ' A stroke starts with the press point, so a click without a drag leaves a one-point
            ' stroke, which is drawn as a dot.
            _current = New List(Of PointF) From {New PointF(e.X, e.Y)}
            _strokes.Add(_current)
            ' Capture keeps mouse moves coming while the pointer is outside the pad, so a stroke
            ' that leaves the edge goes on.
            Capture = True
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _current Is Nothing Then Return
            Dim last As PointF = _current(_current.Count - 1)
            ' Only record when the mouse really moved (saves points).
            If Math.Abs(e.X - last.X) + Math.Abs(e.Y - last.Y) >= 1.5F Then
                _current.Add(New PointF(e.X, e.Y))
                Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            ' Any button release ends the stroke; later moves are ignored until the next left
            ' press.
            _current = Nothing
            Capture = False
        End Sub

        Private Function PenWidth() As Single
            ' The pen width grows with the pad height but is at least 2: a height of 150 gives
            ' about 2.73, and 80 gives 1.45, which is raised to 2.
            Return Math.Max(2.0F, Height / 55.0F)
        End Function

        ''' <summary>
        ''' factor scales both the points and the pen width, so the exported image keeps the
        ''' on-screen shape and stroke weight.
        ''' </summary>
        Private Sub DrawStrokes(g As Graphics, factor As Single)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using inkPen As New Pen(InkColor, PenWidth() * factor)
                inkPen.StartCap = LineCap.Round
                inkPen.EndCap = LineCap.Round
                inkPen.LineJoin = LineJoin.Round
                For Each stroke As List(Of PointF) In _strokes
                    ' A scaled copy is made, so the stored strokes stay in pad coordinates.
                    Dim pts As PointF() = stroke.Select(Function(p) New PointF(p.X * factor, p.Y * factor)).ToArray()
                    If pts.Length = 1 Then
                        ' A single dot (tapping/clicking without dragging).
                        Dim radius As Single = inkPen.Width / 2.0F
                        Using dotBrush As New SolidBrush(InkColor)
                            g.FillEllipse(dotBrush, pts(0).X - radius, pts(0).Y - radius,
                                          radius * 2.0F, radius * 2.0F)
                        End Using
                    ElseIf pts.Length = 2 Then
                        g.DrawLine(inkPen, pts(0), pts(1))
                    Else
                        ' A cardinal spline with tension 0.5 through all the points, which rounds
                        ' off the corners between the recorded samples.
                        g.DrawCurve(inkPen, pts, 0.5F)
                    End If
                Next
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' A dashed guideline to sign on.
            Using guide As New Pen(Color.FromArgb(200, 200, 200), 1.0F)
                guide.DashPattern = {4.0F, 3.0F}
                ' A dashed guideline at three quarters of the height, inset 10 pixels on each
                ' side.
                Dim y As Integer = CInt(Height * 0.75)
                e.Graphics.DrawLine(guide, 10, y, Width - 10, y)
            End Using
            ' The border and guideline are drawn only here; RenderSignature calls DrawStrokes
            ' directly, so they never appear in the export.
            e.Graphics.DrawRectangle(Pens.Silver, 0, 0, Width - 1, Height - 1)
            DrawStrokes(e.Graphics, 1.0F)
        End Sub

        Public Function RenderSignature() As Bitmap
            If _strokes.Count = 0 Then Return Nothing
            ' Render larger than the pad for a sharp result.
            Dim factor As Single = 3.0F
            Using bmp As New Bitmap(CInt(Width * factor), CInt(Height * factor), PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Transparent)
                    DrawStrokes(g, factor)
                End Using
                ' The margin is twice the typed tab's 6, since the image has been scaled up.
                Return SignatureStore.CropToContent(bmp, 12)
            End Using
        End Function
    End Class
End Class
