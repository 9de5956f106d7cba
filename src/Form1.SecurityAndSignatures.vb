' Removes password protection from the open PDF, creates the extra toolbox buttons with their
' drawn icons, and builds the saved-signature menu entries with small previews. Removing a
' password only clears documentSecurity in memory: MarkSecurityChanged then marks the document as
' changed and refreshes the copy-block flag and title, and AskSaveAfterSecurityChange offers to
' save, which is when the change reaches the file. CreateToolIcon is the shared painter for every
' extra toolbox button, each made once behind a null check. Signature menu items come fresh from
' SignatureStore on each call, and each click handler holds its own signature.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography


Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Guards run in a fixed order: no open file, then no protection (an information box), then
    ''' EnsureCanEdit, then the owner-password unlock, and only then the confirmation. Declining at
    ''' any step leaves documentSecurity untouched.
    ''' </summary>
    Private Sub RemovePassword()
        If String.IsNullOrWhiteSpace(currentFilePath) Then
            Exit Sub
        End If
        If documentSecurity Is Nothing Then
            MessageBox.Show(Me, Localization.Tr("This PDF is not protected with a password."), Localization.Tr("Remove Password"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If EnsureCanEdit("Removing the password") = False Then
            Exit Sub
        End If
        ' Without full access the owner password must be given first; if
        ' UnlockWithOwnerPassword(False) returns False, nothing is removed.
        If documentSecurity.FullAccess = False Then
            If UnlockWithOwnerPassword(False) = False Then
                Exit Sub
            End If
        End If
        If MessageBox.Show(Me, Localization.Tr("Remove the password protection from this PDF?"), Localization.Tr("Remove Password"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If
        ' Clearing documentSecurity is the whole in-memory change. MarkSecurityChanged must follow
        ' so the document is flagged as modified and the UI stops showing it as protected.
        documentSecurity = Nothing
        MarkSecurityChanged()
        AskSaveAfterSecurityChange(Localization.Tr("The protection will be removed when the PDF is saved."))
    End Sub

    ''' <summary>
    ''' Sets the structural flag and, when an editor and its document exist, the document's
    ''' IsModified flag, so a pending security change counts as an unsaved edit. Then it refreshes
    ''' the security-dependent UI.
    ''' </summary>
    Private Sub MarkSecurityChanged()
        structuralDocumentModified = True
        If editorManager Is Nothing = False AndAlso editorManager.Document Is Nothing = False Then
            editorManager.Document.IsModified = True
        End If
        UpdateSecurityUi()
    End Sub

    ''' <summary>
    ''' Two line breaks separate the caller's message from the save question. Yes calls
    ''' SaveDocument(False); No leaves the change pending until a later save.
    ''' </summary>
    Private Sub AskSaveAfterSecurityChange(message As String)
        If MessageBox.Show(Me, message & Environment.NewLine & Environment.NewLine & Localization.Tr("Save the PDF now?"), Localization.Tr("Security"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            SaveDocument(False)
        End If
    End Sub

    ''' <summary>
    ''' Copying is blocked only when protection exists and CanCopy is False; an unprotected document
    ''' (Nothing) always allows copying. The title is refreshed afterwards so it can follow the new
    ''' state.
    ''' </summary>
    Private Sub UpdateSecurityUi()
        PdfPageView.TextCopyBlocked = (documentSecurity Is Nothing = False AndAlso documentSecurity.CanCopy = False)
        UpdateFormTitle()
    End Sub

    ''' <summary>
    ''' Three outcomes: empty for an unprotected PDF, the read-only variant when CanModify is False,
    ''' and plain " [protected]" otherwise. The leading space in each string lets the suffix be
    ''' appended straight after the title.
    ''' </summary>
    Private Function GetSecurityTitleSuffix() As String
        If documentSecurity Is Nothing Then
            Return ""
        End If
        If documentSecurity.CanModify = False Then
            Return Localization.Tr(" [protected, read-only]")
        End If
        Return Localization.Tr(" [protected]")
    End Function
    ''' <summary>
    ''' The ellipse button doubles as the guard for the whole set, so repeated calls create nothing
    ''' new. It copies Size and TabIndex from btnToolRectangle, which must already exist.
    ''' </summary>
    Private Sub CreateExtraToolButtons()
        If btnToolEllipse Is Nothing Then
            btnToolEllipse = New Button With {
                .Name = "btnToolEllipse",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("ellipse"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolEllipse.Click, AddressOf btnToolEllipse_Click
            pnlToolbox.Controls.Add(btnToolEllipse)
            ' The other button creators run only inside this guard, so they run on the first call
            ' that creates the ellipse button.
            CreateInkToolButtons()
            CreateTextSelectToolButton()
            CreateStickyToolButton()
            CreateMarkupToolButton()
            CreateStampToolButton()
            CreateSignatureToolButton()
            CreateRedactToolButton()
            CreateDimensionToolButton()
            CreateMeasureToolButtons()
        End If
    End Sub

    ''' <summary>
    ''' There is no separate ellipse tool: the rectangle tool is selected with currentShapeIsEllipse
    ''' set to True. The flag is set first, so both following calls run with ellipse mode already
    ''' on.
    ''' </summary>
    Private Sub btnToolEllipse_Click(sender As Object, e As EventArgs)
        currentShapeIsEllipse = True
        LoadShapeDefaults()
        SetEditorTool(EditorTool.Rectangle, True)
    End Sub

    ''' <summary>
    ''' Paints a 48×48 icon on a transparent background with anti-aliasing, choosing the drawing by
    ''' the kind string. An unknown kind falls through the Select and returns a blank transparent
    ''' bitmap. The caller owns the returned bitmap.
    ''' </summary>
    Friend Shared Function CreateToolIcon(kind As String) As Bitmap
        Dim icon As New Bitmap(48, 48)
        Dim drawColor As Color = Color.FromArgb(32, 32, 32)
        Dim fillColor As Color = Color.FromArgb(228, 228, 228)

        Using iconGraphics As Graphics = Graphics.FromImage(icon)
            iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            iconGraphics.Clear(Color.Transparent)

            Select Case kind
                Case "ellipse"
                    ' The 3-pixel pen straddles the outline, so the stroke reaches from 4.5−1.5 =
                    ' 3 to 43.5+1.5 = 45 across the width and stays inside the 48-pixel bitmap.
                    Dim rectangle As RectangleF = New RectangleF(4.5F, 9.5F, 39, 29)

                    Using brush As New SolidBrush(fillColor)
                        iconGraphics.FillEllipse(brush, rectangle)
                    End Using

                    Using pen As New Pen(drawColor, 3)
                        iconGraphics.DrawEllipse(pen, rectangle)
                    End Using

                Case "textselect"
                    Using brush As New SolidBrush(Color.FromArgb(150, 150, 150))
                        iconGraphics.FillRectangle(brush, 4, 10, 26, 4)
                        iconGraphics.FillRectangle(brush, 4, 22, 20, 4)
                        iconGraphics.FillRectangle(brush, 4, 34, 24, 4)
                    End Using

                    ' A half-transparent blue band (alpha 120) covers the middle gray line to
                    ' suggest selected text. The I-beam cursor is drawn after it.
                    Using brush As New SolidBrush(Color.FromArgb(120, 0, 120, 215))
                        iconGraphics.FillRectangle(brush, 2, 19, 34, 10)
                    End Using

                    Using pen As New Pen(drawColor, 3)
                        iconGraphics.DrawLine(pen, 38, 8, 38, 40)
                        iconGraphics.DrawLine(pen, 33, 7, 43, 7)
                        iconGraphics.DrawLine(pen, 33, 41, 43, 41)
                    End Using

                Case "pen"
                    Using pen As New Pen(Color.FromArgb(0, 70, 200), 3)
                        pen.StartCap = Drawing2D.LineCap.Round
                        pen.EndCap = Drawing2D.LineCap.Round
                        iconGraphics.DrawBezier(pen, New PointF(5, 41), New PointF(12, 31), New PointF(18, 47), New PointF(26, 39))
                    End Using

                    Dim bodyPoints As PointF() = {New PointF(30, 8), New PointF(40, 18), New PointF(20, 38), New PointF(10, 28)}

                    Using brush As New SolidBrush(fillColor)
                        iconGraphics.FillPolygon(brush, bodyPoints)
                    End Using

                    Using pen As New Pen(drawColor, 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawPolygon(pen, bodyPoints)
                    End Using

                    Dim tipPoints As PointF() = {New PointF(10, 28), New PointF(20, 38), New PointF(6, 42)}

                    Using brush As New SolidBrush(drawColor)
                        iconGraphics.FillPolygon(brush, tipPoints)
                    End Using

                Case "highlighttext"
                    ' The translucent yellow band is painted before the dark bars, so the bars
                    ' show on top of it.
                    Using brush As New SolidBrush(Color.FromArgb(170, 255, 225, 0))
                        iconGraphics.FillRectangle(brush, 3, 15, 42, 14)
                    End Using

                    Using brush As New SolidBrush(Color.FromArgb(70, 70, 70))
                        iconGraphics.FillRectangle(brush, 6, 8, 30, 3)
                        iconGraphics.FillRectangle(brush, 6, 20, 36, 4)
                        iconGraphics.FillRectangle(brush, 6, 34, 26, 3)
                    End Using

                    Using pen As New Pen(drawColor, 2)
                        iconGraphics.DrawRectangle(pen, 3, 15, 42, 14)
                    End Using

                ' Both kinds share the three bars, with a thicker middle bar spanning y 18–26. The
                ' underline sits at 30.5, just below that bar, and the strike line at 22, through
                ' its middle.
                Case "underlinetext", "striketext"
                    Using brush As New SolidBrush(Color.FromArgb(70, 70, 70))
                        iconGraphics.FillRectangle(brush, 6, 8, 30, 3)
                        iconGraphics.FillRectangle(brush, 6, 18, 36, 8)
                        iconGraphics.FillRectangle(brush, 6, 36, 26, 3)
                    End Using

                    If kind = "underlinetext" Then
                        Using pen As New Pen(Color.FromArgb(0, 160, 60), 3.5F)
                            iconGraphics.DrawLine(pen, 4, 30.5F, 44, 30.5F)
                        End Using
                    Else
                        Using pen As New Pen(Color.FromArgb(220, 30, 30), 3.5F)
                            iconGraphics.DrawLine(pen, 3, 22, 45, 22)
                        End Using
                    End If

                Case "dimension"
                    Using pen As New Pen(drawColor, 2)
                        ' GDI+ dash lengths are multiples of the pen width, so with width 2 this
                        ' gives 4-pixel dashes and 3-pixel gaps.
                        pen.DashPattern = {2, 1.5F}
                        iconGraphics.DrawLine(pen, 8, 40, 8, 10)
                        iconGraphics.DrawLine(pen, 40, 40, 40, 10)
                    End Using

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 2.5F)
                        iconGraphics.DrawLine(pen, 12, 22, 36, 22)
                    End Using

                    Using brush As New SolidBrush(Color.FromArgb(0, 90, 200))
                        ' The arrow tips point outward at x 9 and 39, and their bases at 16 and 32
                        ' overlap the line ends at 12 and 36 so there is no gap.
                        iconGraphics.FillPolygon(brush, {New PointF(9, 22), New PointF(16, 18), New PointF(16, 26)})
                        iconGraphics.FillPolygon(brush, {New PointF(39, 22), New PointF(32, 18), New PointF(32, 26)})
                    End Using

                    Using brush As New SolidBrush(drawColor)
                        iconGraphics.FillRectangle(brush, 18, 12, 12, 3)
                    End Using

                Case "measurelength"
                    ' A polyline with a 6-pixel dot centered on each vertex, offset by −3 on both
                    ' axes.
                    Dim points As PointF() = {New PointF(6, 38), New PointF(18, 20), New PointF(30, 30), New PointF(42, 10)}

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawLines(pen, points)
                    End Using

                    Using brush As New SolidBrush(drawColor)
                        For Each point As PointF In points
                            iconGraphics.FillEllipse(brush, point.X - 3, point.Y - 3, 6, 6)
                        Next
                    End Using

                ' The circle is centered at (24,24) with radius 18. The diameter line runs through
                ' the center to (37,11); the radius line starts at the center and ends there,
                ' about 13·√2 ≈ 18.4 from the center, i.e. on the rim.
                Case "measureradius", "measurediameter"
                    Using pen As New Pen(drawColor, 2.5F)
                        iconGraphics.DrawEllipse(pen, 6, 6, 36, 36)
                    End Using

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 3)
                        If kind = "measurediameter" Then
                            iconGraphics.DrawLine(pen, 11, 37, 37, 11)
                        Else
                            iconGraphics.DrawLine(pen, 24, 24, 37, 11)
                        End If
                    End Using

                    Using brush As New SolidBrush(drawColor)
                        ' The 5-pixel dot starts at 21.5, so its center falls on (24,24).
                        iconGraphics.FillEllipse(brush, 21.5F, 21.5F, 5, 5)
                    End Using

                Case "circle"
                    Using pen As New Pen(drawColor, 3)
                        iconGraphics.DrawEllipse(pen, 6, 6, 36, 36)
                    End Using

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 2)
                        pen.DashPattern = {2, 1.5F}
                        iconGraphics.DrawLine(pen, 24, 24, 42, 24)
                    End Using

                    Using brush As New SolidBrush(Color.FromArgb(0, 90, 200))
                        iconGraphics.FillEllipse(brush, 21, 21, 6, 6)
                    End Using

                Case "redact"
                    Using pen As New Pen(drawColor, 2.5F)
                        iconGraphics.DrawLine(pen, 6, 10, 42, 10)
                        iconGraphics.DrawLine(pen, 6, 38, 34, 38)
                    End Using

                    ' Uses the shared system black brush, which is not created here and is not
                    ' disposed.
                    iconGraphics.FillRectangle(Brushes.Black, 6, 18, 36, 12)

                Case "signature"
                    Using pen As New Pen(Color.FromArgb(20, 40, 140), 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        pen.StartCap = Drawing2D.LineCap.Round
                        pen.EndCap = Drawing2D.LineCap.Round
                        ' A cardinal spline with tension 0.5 through eight points, giving a smooth
                        ' scribble above the baseline drawn next.
                        iconGraphics.DrawCurve(pen, {New PointF(6, 30), New PointF(12, 14), New PointF(16, 30), New PointF(22, 18), New PointF(27, 28), New PointF(33, 16), New PointF(38, 27), New PointF(43, 22)}, 0.5F)
                    End Using

                    Using pen As New Pen(drawColor, 2)
                        iconGraphics.DrawLine(pen, 5, 38, 43, 38)
                    End Using

                Case "measurecount"
                    Using pen As New Pen(Color.FromArgb(200, 40, 40), 2.5F)
                        iconGraphics.DrawEllipse(pen, 5, 26, 16, 16)
                        iconGraphics.DrawEllipse(pen, 27, 26, 16, 16)
                        iconGraphics.DrawEllipse(pen, 16, 5, 16, 16)
                    End Using

                    ' A pixel-unit font keeps the digits the same size on the fixed 48-pixel
                    ' bitmap. Centered alignment makes each coordinate the center of a circle,
                    ' e.g. the circle at (5,26) of size 16 has center (13,34).
                    Using font As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Pixel)
                        Using brush As New SolidBrush(Color.FromArgb(200, 40, 40))
                            Dim format As New StringFormat()
                            format.Alignment = StringAlignment.Center
                            format.LineAlignment = StringAlignment.Center

                            ' Wrapping the StringFormat in Using disposes it after the three
                            ' digits are drawn.
                            Using textFormat As StringFormat = format
                                iconGraphics.DrawString("1", font, brush, 13, 34.5F, textFormat)
                                iconGraphics.DrawString("2", font, brush, 24, 13.5F, textFormat)
                                iconGraphics.DrawString("3", font, brush, 35, 34.5F, textFormat)
                            End Using
                        End Using
                    End Using

                Case "measureangle"
                    Using pen As New Pen(drawColor, 3)
                        iconGraphics.DrawLine(pen, 7, 40, 43, 40)
                        iconGraphics.DrawLine(pen, 7, 40, 33, 9)
                    End Using

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 2.5F)
                        ' The 44-pixel bounding square starting at (−15,18) is centered on the
                        ' vertex (7,40), so the radius is 22. Sweeping from −50° for 50° ends on
                        ' the baseline and starts along the upper leg, whose slope 31/26 is about
                        ' 50°.
                        iconGraphics.DrawArc(pen, -15, 18, 44, 44, -50, 50)
                    End Using

                Case "measurearea"
                    Dim points As PointF() = {New PointF(7, 14), New PointF(34, 7), New PointF(42, 36), New PointF(14, 41)}

                    ' The translucent fill (alpha 90) is drawn first, then the outline, then the
                    ' vertex dots on top.
                    Using brush As New SolidBrush(Color.FromArgb(90, 0, 90, 200))
                        iconGraphics.FillPolygon(brush, points)
                    End Using

                    Using pen As New Pen(Color.FromArgb(0, 90, 200), 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawPolygon(pen, points)
                    End Using

                    Using brush As New SolidBrush(drawColor)
                        For Each point As PointF In points
                            iconGraphics.FillEllipse(brush, point.X - 3, point.Y - 3, 6, 6)
                        Next
                    End Using

                Case "stamp"
                    Using brush As New SolidBrush(fillColor)
                        ' The handle and base are filled first and then outlined; the red line
                        ' below stands for the stamped mark.
                        iconGraphics.FillRectangle(brush, 17, 5, 14, 16)
                        iconGraphics.FillRectangle(brush, 7, 21, 34, 8)
                    End Using

                    Using pen As New Pen(drawColor, 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawRectangle(pen, 17, 5, 14, 16)
                        iconGraphics.DrawRectangle(pen, 7, 21, 34, 8)
                    End Using

                    Using pen As New Pen(Color.FromArgb(200, 30, 30), 3)
                        iconGraphics.DrawLine(pen, 6, 38, 42, 38)
                    End Using

                Case "sticky"
                    ' Reuses PdfPageView's sticky-note painter inside a 38-pixel square inset 5
                    ' pixels from each edge.
                    PdfPageView.DrawStickyIcon(iconGraphics, New RectangleF(5, 5, 38, 38), Color.FromArgb(255, 210, 0))

                Case "highlighter"
                    ' The yellow swath at the bottom is drawn before the marker body, so the body
                    ' overlaps it.
                    Using brush As New SolidBrush(Color.FromArgb(150, 255, 220, 0))
                        iconGraphics.FillRectangle(brush, 3, 36, 42, 9)
                    End Using

                    Dim bodyPoints As PointF() = {New PointF(28, 4), New PointF(42, 18), New PointF(24, 36), New PointF(10, 22)}

                    Using brush As New SolidBrush(fillColor)
                        iconGraphics.FillPolygon(brush, bodyPoints)
                    End Using

                    Using pen As New Pen(drawColor, 3)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawPolygon(pen, bodyPoints)
                    End Using

                    Dim tipPoints As PointF() = {New PointF(10, 22), New PointF(24, 36), New PointF(18, 40), New PointF(6, 28)}

                    Using brush As New SolidBrush(Color.FromArgb(255, 210, 0))
                        iconGraphics.FillPolygon(brush, tipPoints)
                    End Using

                    Using pen As New Pen(drawColor, 2)
                        pen.LineJoin = Drawing2D.LineJoin.Round
                        iconGraphics.DrawPolygon(pen, tipPoints)
                    End Using

            End Select
        End Using

        ' The Graphics object is disposed by this point; only the bitmap is returned.
        Return icon
    End Function

    ''' <summary>
    ''' Created once, in the same way as the ellipse button, with size and tab order taken from the
    ''' rectangle button.
    ''' </summary>
    Private Sub CreateSignatureToolButton()
        If btnToolSignature Is Nothing Then
            btnToolSignature = New Button With {
                .Name = "btnToolSignature",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("signature"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolSignature.Click, AddressOf btnToolSignature_Click
            pnlToolbox.Controls.Add(btnToolSignature)
        End If
    End Sub

    ''' <summary>
    ''' Builds a new list on each call: one entry with a preview per stored signature, then a
    ''' separator, "New Signature", and a delete submenu. The separator and submenu appear only when
    ''' at least one signature exists. For example, two signatures give five top-level items, and
    ''' the delete submenu has two children.
    ''' </summary>
    Private Function CreateSignatureMenuItems() As List(Of ToolStripItem)
        Dim items As New List(Of ToolStripItem)
        Dim signatures As List(Of SavedSignature) = SignatureStore.GetAll()
        For Each signature As SavedSignature In signatures
            ' A loop-local copy gives each click handler its own signature to act on.
            Dim currentSignature As SavedSignature = signature
            Dim item As New ToolStripMenuItem(currentSignature.Name)
            item.Image = CreateSignaturePreview(currentSignature.FilePath)
            ' Scaling is turned off so the preview keeps its own size instead of shrinking to the
            ' menu's default image size.
            item.ImageScaling = ToolStripItemImageScaling.None
            AddHandler item.Click, Sub(s, ev)
                                       StartPlacingSignature(currentSignature)
                                   End Sub
            items.Add(item)
        Next
        If signatures.Count > 0 Then
            items.Add(New ToolStripSeparator())
        End If
        ' Localization.Pick takes the English and Dutch text directly, unlike Tr. The ampersand
        ' marks the access key.
        Dim newItem As New ToolStripMenuItem(Localization.Pick("&New Signature...", "&Nieuwe handtekening..."))
        AddHandler newItem.Click, Sub(s, ev) CreateNewSignature(True)
        items.Add(newItem)
        If signatures.Count > 0 Then
            Dim deleteItem As New ToolStripMenuItem(Localization.Pick("&Delete Signature", "Handtekening &verwijderen"))
            For Each signature As SavedSignature In signatures
                Dim currentSignature As SavedSignature = signature
                Dim childItem As New ToolStripMenuItem(currentSignature.Name)
                AddHandler childItem.Click, Sub(s, ev)
                                                DeleteSignature(currentSignature)
                                            End Sub
                deleteItem.DropDownItems.Add(childItem)
            Next
            items.Add(deleteItem)
        End If
        Return items
    End Function

    ''' <summary>
    ''' Makes a white preview scaled for the display (110×32 before Ui). The file's bytes are read
    ''' into memory first, so the image is decoded from a MemoryStream rather than from an open
    ''' file.
    ''' </summary>
    Private Function CreateSignaturePreview(filePath As String) As Bitmap
        Dim width As Integer = Ui(110)
        Dim height As Integer = Ui(32)
        Dim preview As New Bitmap(width, height)
        ' Any failure, such as a missing file or unreadable image, is swallowed, and the bitmap is
        ' returned in whatever state it had reached.
        Try
            Using previewGraphics As Graphics = Graphics.FromImage(preview)
                previewGraphics.Clear(Color.White)
                previewGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                Using stream As New MemoryStream(File.ReadAllBytes(filePath))
                    Using source As Image = Image.FromStream(stream)
                        ' Fits the image inside a 2-pixel margin while keeping its aspect ratio.
                        ' For example, at 110×32 a 400×100 source gives min(106/400, 28/100) =
                        ' 0.265, so it is drawn at 106×26.5 from (2, 2.75).
                        Dim scale As Single = Math.Min((width - 4.0F) / source.Width, (height - 4.0F) / source.Height)
                        Dim drawWidth As Single = source.Width * scale
                        Dim drawHeight As Single = source.Height * scale
                        previewGraphics.DrawImage(source, (width - drawWidth) / 2.0F, (height - drawHeight) / 2.0F, drawWidth, drawHeight)
                    End Using
                End Using
                ' The border is drawn after the image, at width−1 and height−1, so its right and
                ' bottom edges stay inside the bitmap.
                previewGraphics.DrawRectangle(Pens.Gainsboro, 0, 0, width - 1, height - 1)
            End Using
        Catch ex As Exception
        End Try
        Return preview
    End Function

End Class
