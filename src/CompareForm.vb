'=============================================================================
' Document comparison: compares a page of the current PDF with a page of
' another PDF and shows the differences: red = content that only exists in
' the old page (removed), green = content that only exists in the new page
' (added), gray = unchanged.
'
' Notes:
'   * Both pages are rendered with Pdfium, reduced to "ink" masks
'     (glyphs/lines) and diffed pixel by pixel.
'   * With "Ignore small shifts" each side's ink is dilated by one pixel, so
'     content that moved slightly does not light up as a change.
'   * This form creates and disposes its own renderer for the other PDF.
'   * Internal zoom/pan canvas (+/-, Ctrl+0 = fit, mouse wheel around the
'     cursor, drag with the left button, double-click = fit).
'   * All labels/captions route through Localization.Pick.
'=============================================================================
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class CompareForm

    Private ReadOnly _newRenderer As PdfiumRenderer
    Private ReadOnly _oldRenderer As PdfiumRenderer
    Private ReadOnly _ownsOldRenderer As Boolean

    Private _result As Bitmap = Nothing
    Private _oldInk As Boolean() = Nothing
    Private _newInk As Boolean() = Nothing
    Private _width, _height, _changedPixels As Integer

    Public Sub New(newRenderer As PdfiumRenderer, newPageIndex As Integer, newTitle As String,
                   oldPdfPath As String, Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Font = baseFont

        _newRenderer = newRenderer
        ' Own renderer for the OTHER pdf: disposed again in OnFormClosed.
        _oldRenderer = New PdfiumRenderer()
        _ownsOldRenderer = True
        If Not _oldRenderer.Open(oldPdfPath) Then _
            Throw New InvalidOperationException(Localization.Pick("The other PDF could not be opened.", "De andere PDF kon niet worden geopend."))

        Text = Localization.Pick("Compare: ", "Vergelijken: ") &
               System.IO.Path.GetFileName(oldPdfPath) & "  →  " & newTitle
        StartPosition = FormStartPosition.CenterParent
        ShowIcon = False
        ShowInTaskbar = False
        KeyPreview = True
        BackColor = Color.White
        ' The minimum size scales with the font, so larger fonts keep the toolbar usable.
        MinimumSize = New Size(width:=Font.Height * 40, height:=Font.Height * 25)

        With System.Windows.Forms.Screen.FromPoint(System.Windows.Forms.Cursor.Position).WorkingArea
            Size = New Size(width:=CInt(.Width * 0.8), height:=CInt(.Height * 0.85))
        End With

        BuildToolbar(newPageIndex, _oldRenderer.PageCount)

        canvas.Dock = DockStyle.Fill
        Controls.Add(canvas)
        ' Docking runs in reverse order of adding, so the toolbar takes the top first and the Fill
        ' canvas gets the rest.
        Controls.Add(toolbar)

        AddHandler Shown, Sub()
                              RunCompare(True)
                              ' Focus on the canvas so the mouse wheel reaches it.
                              canvas.Select()
                          End Sub
        AddHandler KeyDown, Sub(s As Object, e As KeyEventArgs)
                                ' Matches both the numpad key and the main-keyboard key.
                                If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                                    canvas.ZoomBy(1.25F)
                                    e.Handled = True
                                End If
                                If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                                    canvas.ZoomBy(0.8F)
                                    e.Handled = True
                                End If
                                If e.KeyCode = Keys.D0 AndAlso e.Control Then
                                    canvas.FitToWindow()
                                    e.Handled = True
                                End If
                                If e.KeyCode = Keys.Escape Then Close()
                            End Sub
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' The setter with Nothing only stores and invalidates, since FitToWindow returns at once
        ' without an image.
        canvas.Image = Nothing   ' release the canvas's reference to the bitmap before disposing
        ' Both statements after Then are conditional.
        If _result IsNot Nothing Then _result.Dispose() : _result = Nothing
        ' Only dispose of it if this form owns it.
        If _ownsOldRenderer Then
            ' Errors while disposing are swallowed so closing the form cannot throw.
            Try
                _oldRenderer.Dispose()
            Catch
            End Try
        End If
    End Sub

    Private Sub BuildToolbar(newPageIndex As Integer, oldPageCount As Integer)
        Dim pad As Integer = Math.Max(4, Font.Height \ 3)
        toolbar.Dock = DockStyle.Top
        toolbar.AutoSize = True
        toolbar.AutoSizeMode = AutoSizeMode.GrowAndShrink
        toolbar.WrapContents = True
        toolbar.Padding = New Padding(pad * 2, pad, pad * 2, pad)
        toolbar.BackColor = Color.FromArgb(243, 243, 243)

        ' Page fields get a width (based on the character width of the font),
        ' so that 4-digit page numbers fit comfortably instead of being clipped.
        Dim nudWidth As Integer = TextRenderer.MeasureText(text:="0000", font:=Font).Width + pad * 8

        nudNewPage.Minimum = CDec(1)
        nudNewPage.Maximum = CDec(Math.Max(1, _newRenderer.PageCount))
        ' newPageIndex is zero-based. The value is clamped into 1..Maximum.
        nudNewPage.Value = Math.Max(1D, Math.Min(nudNewPage.Maximum, CDec(newPageIndex + 1)))
        nudNewPage.Width = nudWidth
        nudOldPage.Minimum = CDec(1)
        nudOldPage.Maximum = CDec(Math.Max(1, oldPageCount))
        ' Defaults to the same page number, clamped to the old document's page count.
        nudOldPage.Value = Math.Max(1D, Math.Min(nudOldPage.Maximum, CDec(newPageIndex + 1)))   ' same page number by default
        nudOldPage.Width = nudWidth

        ' Quality: how finely we compare the pages (higher = finer lines
        ' recognized, a bit slower).
        cboQuality.DropDownStyle = ComboBoxStyle.DropDownList
        cboQuality.Items.AddRange(New Object() {
            Localization.Pick("Normal", "Normaal"),
            Localization.Pick("High (fine lines)", "Hoog (fijne lijnen)"),
            Localization.Pick("Very high (slow)", "Zeer hoog (traag)")})
        cboQuality.SelectedIndex = 1   ' default "High"
        ' The width is measured from one caption per language plus "WW" as spare room.
        cboQuality.Width = TextRenderer.MeasureText(text:=(Localization.Pick("Very high (slow)", "Hoog (fijne lijnen)") & "WW"), font:=Font).Width + pad * 6

        chkTolerance.Text = Localization.Pick("Ignore small shifts", "Kleine verschuivingen negeren")
        chkTolerance.AutoSize = True
        chkTolerance.Checked = True   ' default: content shifted slightly counts as unchanged
        chkFaint.Text = Localization.Pick("Unchanged faint", "Ongewijzigd vaag")
        chkFaint.AutoSize = True
        chkFaint.Checked = True
        cboShow.DropDownStyle = ComboBoxStyle.DropDownList
        cboShow.Items.AddRange(New Object() {
            Localization.Pick("Show all", "Alles tonen"),
            Localization.Pick("Only removed (red)", "Alleen verwijderd (rood)"),
            Localization.Pick("Only added (green)", "Alleen toegevoegd (groen)")})
        cboShow.SelectedIndex = 0   ' "Show all"
        cboShow.Width = TextRenderer.MeasureText(text:=(Localization.Pick("Only removed (red)", "Alleen toegevoegd (groen)") & "WW"), font:=Font).Width + pad * 6
        btnSave.Text = Localization.Pick("Save as Image...", "Opslaan als afbeelding...")
        btnSave.AutoSize = True
        btnSave.FlatStyle = FlatStyle.System
        AddHandler btnSave.Click, Sub() SaveImage()
        lblStatus.AutoSize = True
        lblStatus.ForeColor = Color.FromArgb(90, 90, 90)

        ' Color legend: states the meaning of the red and green marks.
        Dim legend As New FlowLayoutPanel() With {
            .AutoSize = True, .WrapContents = False,
            .Margin = New Padding(pad * 4, pad, 0, 0)}
        legend.Controls.Add(LegendSwatch(System.Drawing.Color.FromArgb(220, 30, 30), Localization.Pick("only in old (removed)", "alleen in oud (verwijderd)"), pad))
        legend.Controls.Add(LegendSwatch(System.Drawing.Color.FromArgb(0, 160, 60), Localization.Pick("only in new (added)", "alleen in nieuw (toegevoegd)"), pad))

        AddLabel(Localization.Pick("New: page", "Nieuw: pagina"), pad)
        toolbar.Controls.Add(nudNewPage)
        AddLabel(Localization.Pick("Old: page", "Oud: pagina"), pad)
        toolbar.Controls.Add(nudOldPage)
        AddLabel(Localization.Pick("Quality:", "Kwaliteit:"), pad)
        toolbar.Controls.Add(cboQuality)
        toolbar.Controls.Add(chkTolerance)
        toolbar.Controls.Add(chkFaint)
        toolbar.Controls.Add(cboShow)
        toolbar.Controls.Add(btnSave)
        toolbar.Controls.Add(legend)
        toolbar.Controls.Add(lblStatus)

        ' Small consistent gap between the toolbar items.
        For Each ctl As Control In toolbar.Controls
            ' The legend keeps its own larger left margin.
            If ctl IsNot legend Then ctl.Margin = New Padding(0, pad, pad * 2, 0)
        Next

        AddHandler nudNewPage.ValueChanged, Sub() RunCompare(True)
        AddHandler nudOldPage.ValueChanged, Sub() RunCompare(True)
        AddHandler cboQuality.SelectedIndexChanged, Sub() RunCompare(True)
        ' Tolerance, faint and show options reuse the existing masks and only rebuild the colored
        ' image.
        AddHandler chkTolerance.CheckedChanged, Sub() RunCompare(False)   ' no re-render: only redo the blend
        AddHandler chkFaint.CheckedChanged, Sub() RunCompare(False)
        AddHandler cboShow.SelectedIndexChanged, Sub() RunCompare(False)
    End Sub

    Private Sub AddLabel(caption As String, unit As Integer)
        toolbar.Controls.Add(New Label() With {.Text = caption, .AutoSize = True})
    End Sub

    Private Function LegendSwatch(swatchColor As Color, caption As String, unit As Integer) As Control
        Dim swatch As New FlowLayoutPanel() With {
            .AutoSize = True, .WrapContents = False,
            .Margin = New Padding(0, 0, unit * 3, 0)}
        swatch.Controls.Add(New Panel() With {.BackColor = swatchColor,
                                              .Size = New Size(width:=Font.Height, height:=Font.Height),
                                              .Margin = New Padding(0, 0, unit, 0)})
        swatch.Controls.Add(New Label() With {.Text = caption, .AutoSize = True})
        Return swatch
    End Function

    ''' <summary>Makes an "ink" mask: True where the gray value of a pixel,
    ''' after scaling the source onto a white w x h bitmap, is below 215.</summary>
    Private Shared Function ToInk(source As Bitmap, w As Integer, h As Integer) As Boolean()
        Using gray As New Bitmap(width:=w, height:=h, format:=PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(gray)
                ' Areas the source leaves transparent end up white and so never count as ink.
                g.Clear(Color.White)
                ' Nearest neighbour with half-pixel offset copies source pixels without blending
                ' or a half-pixel shift, so the 215 threshold sees the rendered values.
                g.InterpolationMode = InterpolationMode.NearestNeighbor
                g.PixelOffsetMode = PixelOffsetMode.Half
                g.DrawImage(source, New Rectangle(0, 0, w, h), New Rectangle(0, 0, source.Width, source.Height), GraphicsUnit.Pixel)
            End Using
            Dim gdat As BitmapData = gray.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                Dim stride As Integer = gdat.Stride
                ' Row offsets use the stride rather than w * 4, so any row padding is skipped.
                Dim pix(stride * h - 1) As Byte
                Marshal.Copy(gdat.Scan0, pix, 0, pix.Length)
                Dim ink(w * h - 1) As Boolean
                For y As Integer = 0 To h - 1
                    Dim row As Integer = y * stride
                    Dim irow As Integer = y * w
                    For x As Integer = 0 To w - 1
                        Dim k As Integer = row + x * 4
                        ' Reads the bytes in B, G, R order and weights them 0.114, 0.587 and
                        ' 0.299. Example: a mid-gray pixel of 200,200,200 gives v = 200, which
                        ' counts as ink because it is below 215; white gives 255, which is not
                        ' ink.
                        Dim v As Integer = (pix(k) * 114 + pix(k + 1) * 587 + pix(k + 2) * 299) \ 1000
                        ink(irow + x) = v < 215
                    Next
                Next
                Return ink
            Finally
                gray.UnlockBits(gdat)
            End Try
        End Using
    End Function

    Private Sub RunCompare(rerender As Boolean)
        ' Events raised before the form has a handle are ignored. The Shown handler runs the first
        ' compare.
        If Not IsHandleCreated Then Return
        Cursor = Cursors.WaitCursor
        lblStatus.Text = Localization.Pick("Comparing...", "Bezig met vergelijken...")
        ' Repaints the label now, because the comparison blocks the UI thread until it finishes.
        lblStatus.Refresh()
        Try
            ' A missing mask forces a render even when only an option changed, e.g. before the
            ' first successful compare.
            If rerender OrElse _oldInk Is Nothing Then RenderInk()
            BuildResult()
            ' The percentage is of all page pixels, blank paper included. The guard avoids
            ' dividing by zero.
            Dim pct As Double = If(_width * _height > 0, _changedPixels * 100.0 / (_width * _height), 0)
            lblStatus.Text = If(_changedPixels = 0, Localization.Pick("No differences found.", "Geen verschillen gevonden."),
                                Localization.Pick("Differences: ", "Verschillen: ") & pct.ToString("0.00") & "%")
        Catch ex As Exception
            ' On failure the previous result image stays on the canvas.
            lblStatus.Text = Localization.Pick("Error: ", "Fout: ") & ex.Message
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Renders BOTH pages to an ink mask. The new page is rendered
    ''' at a size based on the quality combo (longest side 2500, 4500 or 6500
    ''' px); the other page is scaled to the same width and both masks are
    ''' resampled to exactly the same pixel size, so we compare identical
    ''' geometry.</summary>
    Private Sub RenderInk()
        Dim newIdx As Integer = CInt(nudNewPage.Value) - 1
        Dim oldIdx As Integer = CInt(nudOldPage.Value) - 1

        ' Index 0 gives 2500 and index 2 gives 6500. Any other index, including -1, gives 4500.
        Dim sw As Single = If(cboQuality.SelectedIndex = 0, 2500, If(cboQuality.SelectedIndex = 2, 6500, 4500))
        Dim nsz As SizeF = _newRenderer.GetPageSize(newIdx)
        ' Max(1) keeps a zero-size page from dividing by zero. Example: an A4 page of 595 x 842 at
        ' 4500 gives a factor of about 5.344 and a mask of 3180 x 4500.
        Dim factor As Single = sw / System.Math.Max(1.0F, System.Math.Max(nsz.Width, nsz.Height))
        ' At least 1 px so the bitmaps and masks are never empty.
        _width = System.Math.Max(1, CInt(nsz.Width * factor))
        _height = System.Math.Max(1, CInt(nsz.Height * factor))

        Using b As Bitmap = _newRenderer.RenderPage(newIdx, factor)
            _newInk = ToInk(b, _width, _height)
        End Using
        Dim osz As SizeF = _oldRenderer.GetPageSize(oldIdx)
        ' The old page is scaled to the new page's pixel width, not its height. ToInk then
        ' stretches it to _width x _height, so pages with a different aspect ratio are compared
        ' with a vertical stretch or squash.
        Dim ofactor As Single = _width / System.Math.Max(1.0F, osz.Width)
        Using b As Bitmap = _oldRenderer.RenderPage(oldIdx, ofactor)
            _oldInk = ToInk(b, _width, _height)
        End Using
    End Sub

    ''' <summary>
    ''' Radius 1 turns each ink pixel into a 3 x 3 block, which is 9 pixels, or fewer at the image
    ''' edges.
    ''' </summary>
    Private Function Dilate(ink As Boolean()) As Boolean()
        Dim r As Integer = 1
        Dim w As Integer = _width, h As Integer = _height
        Dim outr(ink.Length - 1) As Boolean
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                If ink(y * w + x) Then
                    For dy As Integer = -r To r
                        Dim yy As Integer = y + dy
                        If yy < 0 OrElse yy >= h Then Continue For
                        For dx As Integer = -r To r
                            Dim xx As Integer = x + dx
                            If xx >= 0 AndAlso xx < w Then outr(yy * w + xx) = True
                        Next
                    Next
                End If
            Next
        Next
        Return outr
    End Function

    Private Sub BuildResult()
        Dim w As Integer = _width, h As Integer = _height

        ' Blend: gray for unchanged content, red where content on the old side
        ' is absent on the new side (removed), green for added.
        Dim oldCov As Boolean() = If(chkTolerance.Checked, Dilate(_oldInk), _oldInk)
        Dim newCov As Boolean() = If(chkTolerance.Checked, Dilate(_newInk), _newInk)

        ' Display mode: "Show all" shows both changed colors; red-only = only
        ' showing removed (red) changes; green-only = only added (green) changes.
        Dim showRed As Boolean = (cboShow.SelectedIndex <> 2)
        Dim showGreen As Boolean = (cboShow.SelectedIndex <> 1)

        ' Unchanged (or hidden) content: light gray when "Unchanged faint" is
        ' checked, dark gray otherwise.
        Dim gray As Color = If(chkFaint.Checked, Color.FromArgb(200, 200, 200), Color.FromArgb(60, 60, 60))

        Dim bmp As New Bitmap(width:=w, height:=h, format:=PixelFormat.Format32bppArgb)
        Dim dat As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim changed As Integer = 0
        Try
            Dim stride As Integer = dat.Stride
            Dim pix(stride * h - 1) As Byte
            For y As Integer = 0 To h - 1
                Dim row As Integer = y * stride
                For x As Integer = 0 To w - 1
                    Dim i As Integer = y * w + x
                    Dim onOld As Boolean = _oldInk(i)
                    Dim onNew As Boolean = _newInk(i)
                    Dim c As Color = Color.White
                    ' Raw ink of one side is tested against the possibly dilated coverage of the
                    ' other. With tolerance on, a stroke that moved by one pixel is still covered
                    ' and stays gray.
                    If onOld AndAlso Not newCov(i) Then
                        ' Red = was removed (exists in old but neither at the same nor a nearby position in the new)
                        changed += 1
                        c = If(showRed, Color.FromArgb(220, 30, 30), gray)
                    ElseIf onNew AndAlso Not oldCov(i) Then
                        ' Green = added
                        changed += 1
                        c = If(showGreen, Color.FromArgb(0, 160, 60), gray)
                    ElseIf onOld OrElse onNew Then
                        c = gray
                    End If
                    Dim k As Integer = row + x * 4
                    ' 32bpp ARGB is stored in memory as B, G, R, A.
                    pix(k) = c.B : pix(k + 1) = c.G : pix(k + 2) = c.R : pix(k + 3) = c.A
                Next
            Next
            ' The whole buffer is built first and copied into the locked bits once.
            Marshal.Copy(pix, 0, dat.Scan0, pix.Length)
        Finally
            bmp.UnlockBits(dat)
        End Try
        _changedPixels = changed
        Dim previous As Bitmap = _result
        ' The new bitmap is handed to the canvas before the old one is disposed, so the canvas
        ' never holds a disposed image.
        _result = bmp
        ' Push the colored result directly into the zoomable canvas.
        canvas.Image = _result
        previous?.Dispose()
    End Sub

    Private Sub SaveImage()
        If _result Is Nothing Then Return
        Using dlg As New SaveFileDialog With {
            .Title = btnSave.Text.Replace("...", ""), .Filter = "PNG (*.png)|*.png", .DefaultExt = "png", .FileName = Localization.Pick("comparison", "vergelijking") & ".png"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then _result.Save(dlg.FileName, Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Zoomable, pan-able image canvas - internal helper of the
    ''' CompareForm. Not IDisposable (does not own the <see cref="Bitmap"/>; the
    ''' compare form disposes of it).</summary>
    Private NotInheritable Class CompareCanvas
        Inherits Control

        Private _image As Bitmap = Nothing
        Private _zoom As Single = 1.0F
        Private _offset As PointF = PointF.Empty
        Private _dragStart As Point
        Private _dragOffset As PointF
        Private _dragging As Boolean = False
        Private _fitted As Boolean = False

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.FromArgb(90, 90, 90)
            Cursor = Cursors.Hand
            SetStyle(ControlStyles.Selectable, True)
        End Sub

        Public Property Image As Bitmap
            Get
                Return _image
            End Get
            Set(value As Bitmap)
                ' Only snap to a fit if this really is another page size (or the
                ' first image). Otherwise the zoom would change whenever we
                ' rebuild the result - e.g. when toggling a display option.
                Dim samePage As Boolean = _image IsNot Nothing AndAlso value IsNot Nothing AndAlso
                                          _image.Width = value.Width AndAlso _image.Height = value.Height
                _image = value
                ' Refits when the page size changes or when no fit has succeeded yet. Otherwise
                ' the user's zoom and pan are kept.
                If Not samePage OrElse Not _fitted Then FitToWindow()
                Invalidate()
            End Set
        End Property

        Public Sub FitToWindow()
            ' A tiny client area leaves _fitted False, so the next image set tries the fit again.
            If _image Is Nothing OrElse ClientSize.Width < 10 OrElse ClientSize.Height < 10 Then Return
            ' Leaves 10 px of border on each side.
            _zoom = Math.Min(1.0F * (ClientSize.Width - 20) / _image.Width, 1.0F * (ClientSize.Height - 20) / _image.Height)
            _offset = New PointF((ClientSize.Width - _image.Width * _zoom) / 2, (ClientSize.Height - _image.Height * _zoom) / 2)
            _fitted = True
            Invalidate()
        End Sub

        Public Sub ZoomBy(factor As Single, Optional around As Point? = Nothing)
            If _image Is Nothing Then Return
            Dim p As Point = If(around, New Point(ClientSize.Width \ 2, ClientSize.Height \ 2))
            ' Zoom is clamped to 0.02 to 16.
            Dim nz As Single = Math.Max(0.02F, Math.Min(16.0F, _zoom * factor))
            ' Keeps the image point under p fixed while zooming. Example: with p.X = 400, offset
            ' 100 and zoom 1 going to 2, that point is 300 image px in, so the new offset is 400 -
            ' 600 = -200.
            _offset = New PointF(p.X - (p.X - _offset.X) * nz / _zoom, p.Y - (p.Y - _offset.Y) * nz / _zoom)
            _zoom = nz
            Invalidate()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' Every resize refits, which discards the user's zoom and pan.
            If _image IsNot Nothing AndAlso Not _dragging Then FitToWindow()
        End Sub
        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            ' Using 1/1.2 for the other direction means one step in and one step out return to the
            ' same zoom.
            ZoomBy(If(e.Delta > 0, 1.2F, 1 / 1.2F), e.Location)
        End Sub
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            If e.Button = MouseButtons.Left Then
                ' Capture keeps mouse moves arriving while dragging outside the canvas.
                _dragging = True : _dragStart = e.Location : _dragOffset = _offset : Capture = True
            End If
        End Sub
        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If _dragging Then _offset = New PointF(_dragOffset.X + e.X - _dragStart.X, _dragOffset.Y + e.Y - _dragStart.Y) : Invalidate()
        End Sub
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            _dragging = False : Capture = False
        End Sub
        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            ' Double-click = fit the whole image back into the window.
            MyBase.OnMouseDoubleClick(e)
            FitToWindow()
        End Sub
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _image Is Nothing Then Return
            ' Magnification shows crisp pixels. Reduction uses bilinear filtering so thin lines
            ' are not dropped.
            e.Graphics.InterpolationMode = If(_zoom >= 1.0F, InterpolationMode.NearestNeighbor, InterpolationMode.HighQualityBilinear)
            e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
            e.Graphics.DrawImage(_image, New RectangleF(_offset.X, _offset.Y, _image.Width * _zoom, _image.Height * _zoom))
        End Sub
    End Class

End Class
