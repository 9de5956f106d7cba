' Draws, hit-tests and drags two kinds of page annotation: stamps, which can be moved, resized and
' rotated, and sticky-note icons, which can only be moved. Objects store their positions in page
' units. Screen positions multiply those by the zoom factor, which is floored at 0.1 everywhere.
' Each mouse handler returns True when it consumes the event. A drag always runs the same way:
' MouseDown records the starting state and captures the mouse, MouseMove edits the live object,
' and MouseUp raises a change event only if the pointer really moved. Selection is one id plus the
' view that owns it, kept shared so only one item is selected across all views.
Imports PDFiumCore
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class PdfPageView

    Inherits Control

#Region "INK"

    ''' <summary>
    ''' Returns a new list on each call, so callers can iterate it while the page's object list
    ''' changes. With no page loaded it returns an empty list.
    ''' </summary>
    Private Function GetStamps() As List(Of StampObject)
        If _editorPage Is Nothing Then Return New List(Of StampObject)()
        Return _editorPage.Objects.OfType(Of StampObject)().ToList()
    End Function
    ''' <summary>
    ''' Page units times zoom give the unrotated screen box. For example, a stamp at (100, 50) sized
    ''' 120x40 at zoom 1.5 becomes (150, 75, 180, 60).
    ''' </summary>
    Private Function GetStampScreenRect(stamp As StampObject) As RectangleF
        Dim z As Single = Math.Max(0.1F, _zoomFactor)
        Return New RectangleF(stamp.X * z, stamp.Y * z, stamp.Width * z, stamp.Height * z)
    End Function

    '' Stampın ekrandaki merkez noktası (pivot).
    Private Function GetStampScreenCenter(stamp As StampObject) As PointF
        Dim r = GetStampScreenRect(stamp)
        Return New PointF(r.X + r.Width / 2.0F, r.Y + r.Height / 2.0F)
    End Function

    '' Bir ekran noktasını stampın merkezine göre, eksenlerine hizalı
    '' yerel koordinata çevirir (stamp dönükken doğru sınama için).
    Private Function ToStampLocal(stamp As StampObject, pt As PointF) As PointF
        ' The angle is negated so the point is turned back by the stamp's own rotation. At 90
        ' degrees, a point 10 px right of the centre maps to local (0, -10), which is the
        ' unrotated top side. That matches how DrawStamps rotates the shape.
        Dim c = GetStampScreenCenter(stamp)
        Dim dx = pt.X - c.X, dy = pt.Y - c.Y
        ' Stampı dönmemiş saymak için tersine döndür
        Dim a = -stamp.Rotation * Math.PI / 180.0
        Return New PointF(CSng(dx * Math.Cos(a) - dy * Math.Sin(a)), CSng(dx * Math.Sin(a) + dy * Math.Cos(a)))
    End Function

    Private Function HandleSize() As Single
        ' Handles grow with DPI but never shrink below 8 px. At 144 DPI the size is 12 px, and at
        ' 72 DPI it stays at 8 px.
        Return 8.0F * Math.Max(1.0F, DeviceDpi / 96.0F)
    End Function

    '' Yeniden boyutlandırma tutacağı yerel konumda (sağ-alt köşe).
    Private Function ResizeHandleLocal(stamp As StampObject) As PointF
        ' Local coordinates are centre-based, so half the width and half the height give the
        ' bottom-right corner at any rotation.
        Dim r = GetStampScreenRect(stamp)
        Return New PointF(r.Width / 2.0F, r.Height / 2.0F)
    End Function

    '' Döndürme tutacağı yerel konumda (üst kenarın dışı).
    Private Function RotateHandleLocal(stamp As StampObject) As PointF
        Dim r = GetStampScreenRect(stamp)
        ' The handle sits 2.5 handle sizes above the top edge. DrawStamps joins it to that edge
        ' with a line.
        Return New PointF(0.0F, -r.Height / 2.0F - HandleSize() * 2.5F)
    End Function

    Private Function HitTestStamp(pt As Point, ByRef onHandle As Boolean) As StampObject
        ' This wrapper throws away the exact mode and reports only whether a resize or rotate
        ' handle was hit.
        Dim mode As StampDragMode = Nothing
        Dim st = HitTestStampMode(pt, mode)
        onHandle = (mode = StampDragMode.Resize OrElse mode = StampDragMode.Rotate)
        Return st
    End Function

    Private Function HitTestStampMode(pt As Point, ByRef mode As StampDragMode) As StampObject
        mode = StampDragMode.None
        Dim stamps = GetStamps()
        ' Each handle's hit area is a square whose half-side is 0.9 of the handle size, so about
        ' 7.2 px each way at 96 DPI.
        Dim hitMargin As Single = HandleSize() * 0.9F

        ' The list is walked from last to first because later stamps are painted on top. That way
        ' the visible, topmost stamp wins.
        For i = stamps.Count - 1 To 0 Step -1
            Dim st = stamps(i)
            Dim local = ToStampLocal(st, pt)
            Dim sr = GetStampScreenRect(st)

            ' Handles exist only on the selected stamp. They are tested before the body because
            ' the resize handle lies on the body's corner; testing the body first would turn a
            ' resize into a move.
            If st.Id = _selectedStampId Then
                ' Önce tutacaklar: döndürme, sonra boyutlandırma.
                Dim rh = RotateHandleLocal(st)
                If Math.Abs(local.X - rh.X) <= hitMargin AndAlso Math.Abs(local.Y - rh.Y) <= hitMargin Then
                    mode = StampDragMode.Rotate
                    Return st
                End If
                Dim szh = ResizeHandleLocal(st)
                If Math.Abs(local.X - szh.X) <= hitMargin AndAlso Math.Abs(local.Y - szh.Y) <= hitMargin Then
                    mode = StampDragMode.Resize
                    Return st
                End If
            End If

            ' The body test is an axis-aligned check in the stamp's local frame, so it stays exact
            ' at any rotation.
            If Math.Abs(local.X) <= sr.Width / 2.0F AndAlso Math.Abs(local.Y) <= sr.Height / 2.0F Then
                mode = StampDragMode.Move
                Return st
            End If
        Next

        Return Nothing
    End Function

    Private Sub DrawStamps(g As Graphics)
        Dim stamps = GetStamps()
        If stamps.Count = 0 Then Return

        Dim z = Math.Max(0.1F, _zoomFactor)
        ' The caller's smoothing and text hints are saved here and restored in the outer Finally,
        ' so other drawing on the same Graphics is not affected.
        Dim prevSmoothing = g.SmoothingMode
        Dim prevText = g.TextRenderingHint
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        Try
            For Each st In stamps
                Dim r = GetStampScreenRect(st)
                Dim center = GetStampScreenCenter(st)

                ' Each stamp saves and restores the Graphics state. Without this, the translate
                ' and rotate calls would pile up from one stamp to the next.
                Dim prev = g.Save()
                Try
                    ' Döndürme merkeze göre: önce ötele, döndür.
                    g.TranslateTransform(center.X, center.Y)
                    g.RotateTransform(st.Rotation)

                    ' After translating to the centre, the stamp's box is re-expressed centred on
                    ' the origin. The shape, its handles and the hit test then all share one
                    ' frame.
                    Dim lr As New RectangleF(-r.Width / 2.0F, -r.Height / 2.0F, r.Width, r.Height)
                    DrawStampGraphic(g, lr, st.StampText, st.VisibleSubtitle, st.StampColor, z)

                    If st.Id = _selectedStampId Then
                        ' Seçim çerçevesi + boyutlandırma ve döndürme tutacakları.
                        Dim br = lr
                        ' The dashed frame is pushed 3 px outside the stamp so it does not cover
                        ' the stamp's own border.
                        br.Inflate(3.0F, 3.0F)
                        Using brSel = New Pen(Color.FromArgb(0, 103, 192), 1.5F)
                            brSel.DashStyle = DashStyle.Dash
                            g.DrawRectangle(brSel, br.X, br.Y, br.Width, br.Height)
                        End Using

                        ' Yeniden boyutlandırma tutacağı (sağ-alt köşe).
                        Dim hs = HandleSize()
                        Dim szH = ResizeHandleLocal(st)
                        Dim hr = New RectangleF(szH.X - hs / 2.0F, szH.Y - hs / 2.0F, hs, hs)
                        g.FillRectangle(Brushes.White, hr)
                        Using hp = New Pen(Color.FromArgb(0, 103, 192), 1.5F)
                            g.DrawRectangle(hp, hr.X, hr.Y, hr.Width, hr.Height)
                        End Using

                        ' Döndürme tutacağı (üstte), üst kenara bir çizgi ile bağlı.
                        Dim rotH = RotateHandleLocal(st)
                        Using connector = New Pen(Color.FromArgb(0, 103, 192), 1.5F)
                            ' The connector runs from the middle of the top edge to the bottom of
                            ' the rotate handle's circle.
                            g.DrawLine(connector, 0, lr.Top, rotH.X, rotH.Y + hs / 2.0F)
                            Dim rr = New RectangleF(rotH.X - hs / 2.0F, rotH.Y - hs / 2.0F, hs, hs)
                            g.FillEllipse(Brushes.White, rr)
                            g.DrawEllipse(connector, rr)
                        End Using
                    End If
                Finally
                    g.Restore(prev)
                End Try
            Next
        Finally
            g.SmoothingMode = prevSmoothing
            g.TextRenderingHint = prevText
        End Try
    End Sub

    ''' <summary>
    ''' The shared entry point draws a stamp into any rectangle. The caller chooses the coordinate
    ''' space, and scale only adjusts the border thickness.
    ''' </summary>
    Public Shared Sub DrawStampGraphic(g As Graphics, r As RectangleF, stampText As String, subtitle As String, stampColor As Color, scale As Single)
        ' Ekranda (boyutlar ekran piksellerinde) ve yazıcı çıktısında aynı
        ' görseli üretir. scale, çizgi kalınlığını ölçeğe göre ayarlar.
        If r.Width < 2.0F OrElse r.Height < 2.0F Then Return

        ' The border width follows scale but is at least 1 px. It is 2.2 px at scale 1 and 1 px at
        ' scale 0.3.
        Dim lw As Single = Math.Max(1.0F, 2.2F * scale)
        Dim br = r
        ' The path is shrunk by half the pen width so the stroked border stays inside r.
        br.Inflate(-lw / 2.0F, -lw / 2.0F)
        ' The corner radius is 18% of the shorter side. A 200x60 box gives a radius of about 10.
        Dim radius = Math.Min(br.Height, br.Width) * 0.18F

        Using path = RoundedRect(br, radius)
            ' An alpha of 28 turns the stamp colour into a faint tint behind the text.
            Using fill = New SolidBrush(Color.FromArgb(28, stampColor))
                g.FillPath(fill, path)
            End Using
            Using bp = New Pen(stampColor, lw)
                g.DrawPath(bp, path)
            End Using
        End Using

        Dim hasSub = Not String.IsNullOrWhiteSpace(subtitle)
        ' The text area is inset on both sides by 15% of the height. When a subtitle is present,
        ' it uses only the top 68% of the height.
        Dim tr = New RectangleF(br.X + br.Height * 0.15F, br.Y,
                                Math.Max(1.0F, br.Width - br.Height * 0.3F),
                                If(hasSub, br.Height * 0.68F, br.Height))
        ' The font starts as a fraction of the text-area height. For example, a 60 px tall stamp
        ' with a subtitle gets a text area about 39 px high and a font of about 24 px.
        Dim fontSize = Math.Max(1.0F, tr.Height * (If(hasSub, 0.62F, 0.55F)))

        Using fmt = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoClip}
            Dim f = New Font("Arial", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
            Dim ms = g.MeasureString(If(stampText, ""), f)
            ' If the measured text is too wide, the font is scaled down by the ratio of the two
            ' widths. A 300 px wide string in a 150 px area halves the font size. The check on
            ' ms.Width being above zero guards the division when the text is empty.
            If ms.Width > tr.Width AndAlso ms.Width > 0 Then
                f.Dispose()
                fontSize = Math.Max(1.0F, fontSize * tr.Width / ms.Width)
                f = New Font("Arial", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
            End If

            Using txt = New SolidBrush(stampColor)
                g.DrawString(If(stampText, ""), f, txt, tr, fmt)

                If hasSub Then
                    ' The subtitle band starts at 60% of the height, so it slightly overlaps the
                    ' bottom of the 68% main-text area.
                    Dim sr = New RectangleF(tr.X, br.Y + br.Height * 0.6F, tr.Width, br.Height * 0.34F)
                    Using sf = New Font("Arial", Math.Max(1.0F, sr.Height * 0.62F), FontStyle.Regular, GraphicsUnit.Pixel)
                        g.DrawString(subtitle, sf, txt, sr, fmt)
                    End Using
                End If
            End Using
            f.Dispose()
        End Using
    End Sub

    Private Shared Function RoundedRect(r As RectangleF, radius As Single) As GraphicsPath
        Dim path = New GraphicsPath()
        ' The arc diameter is twice the radius but at least 0.5. This keeps AddArc from being
        ' given a zero-sized arc when the radius is 0.
        Dim d = Math.Max(0.5F, radius * 2.0F)
        ' Four quarter arcs go clockwise from the top-left. GraphicsPath joins each arc to the
        ' next with a straight side, and CloseFigure adds the left side.
        path.AddArc(r.Left, r.Top, d, d, 180.0F, 90.0F)
        path.AddArc(r.Right - d, r.Top, d, d, 270.0F, 90.0F)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0.0F, 90.0F)
        path.AddArc(r.Left, r.Bottom - d, d, d, 90.0F, 90.0F)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Stamp selection takes priority over the drag-tool modes only for reading the hit. A click
    ''' that misses every stamp always clears the stamp selection and lets other handlers run.
    ''' </summary>
    Private Function HandleStampMouseDown(e As MouseEventArgs) As Boolean
        ' Bir damgaya tıklanırsa olayı yakalar. Yakalanmazsa False döner
        ' ve olay diğer sayfa öğelerine bırakılır.
        If TextSelectMode OrElse _inkMode Then Return False

        Dim mode As StampDragMode = Nothing
        Dim st = HitTestStampMode(e.Location, mode)
        If st Is Nothing Then
            ' This clears the selection even when a drawing tool is active, because that check
            ' comes only after a hit.
            ClearStampSelectionGlobal()
            Return False
        End If

        ' Çizim araçları etkinken tıklama damgayı seçmez.
        If _rectangleMode OrElse _lineMode OrElse _freeArrowMode Then Return False

        ' StampSelected is raised before the selection changes. After that, any selection in
        ' another view is cleared before this view takes ownership.
        StampSelected?.Invoke(st)
        ClearStampSelectionGlobal()
        _selectedStampId = st.Id
        _selectedStampView = Me
        Invalidate()

        If e.Button = MouseButtons.Right Then
            ShowStampMenu(st, e.Location)
            Return True
        End If

        If e.Button <> MouseButtons.Left Then Return True

        ' Çift tıklama damgayı açma istemi gönderir.
        If e.Clicks >= 2 AndAlso mode = StampDragMode.Move Then
            StampOpenRequested?.Invoke(st)
            Return True
        End If

        _draggingStamp = st
        _stampDragMode = mode
        _stampDragStartMouse = e.Location
        ' The snapshot serves two purposes. It is the baseline every MouseMove works from, and it
        ' is the "before" state passed to StampChanged on MouseUp.
        _stampDragStartState = StampState.Capture(st)
        _stampDragMoved = False
        ' Capturing the mouse keeps MouseMove and MouseUp arriving here even when the pointer
        ' leaves the control during the drag.
        Capture = True
        Return True
    End Function

    Private Function HandleStampMouseMove(e As MouseEventArgs) As Boolean
        ' During a drag, every move is consumed, whatever the button state.
        If _draggingStamp IsNot Nothing Then
            ' Daha önce taşınmadıysa küçük titremeleri tıklama kabul et.
            If Not _stampDragMoved AndAlso Math.Abs(e.X - _stampDragStartMouse.X) < 3 AndAlso
                Math.Abs(e.Y - _stampDragStartMouse.Y) < 3 Then Return True
            ' Once set, this stays True for the rest of the drag, so the 3 px dead zone applies
            ' only before the first real movement.
            _stampDragMoved = True

            Dim z As Single = Math.Max(0.1F, _zoomFactor)
            Dim st0 = _stampDragStartState
            Dim st = _draggingStamp

            ' Merkez sabit kalsın: hem yeniden boyutlandırma hem döndürme
            ' başlangıçtaki merkezi pivot olarak kullanır.
            Dim cx As Single = (st0.X + st0.Width / 2.0F) * z
            Dim cy As Single = (st0.Y + st0.Height / 2.0F) * z

            Select Case _stampDragMode
                Case StampDragMode.Resize
                    ' Fare merkezden uzaklaştıkça büyür.
                    Dim d0 As Double = Math.Max(1.0, Math.Sqrt((_stampDragStartMouse.X - cx) ^ 2 +
                                                               (_stampDragStartMouse.Y - cy) ^ 2))
                    Dim d1 As Double = Math.Sqrt((e.X - cx) ^ 2 + (e.Y - cy) ^ 2)
                    ' For example, a pointer that started 50 px from the centre and is now 75 px
                    ' away gives f = 1.5, so a 100x40 stamp becomes 150x60. f is floored at 0.2,
                    ' and the size at 20x10 page units.
                    Dim f As Single = CSng(Math.Max(0.2, d1 / d0))
                    st.Width = Math.Max(20.0F, st0.Width * f)
                    st.Height = Math.Max(10.0F, st0.Height * f)
                    ' Merkezi sabit tut.
                    st.X = st0.X + (st0.Width - st.Width) / 2.0F
                    st.Y = st0.Y + (st0.Height - st.Height) / 2.0F
                Case StampDragMode.Rotate
                    ' Merkezden fareye olan açının değişimini uygula.
                    ' Shift, 15°'lik artışlara yapıştırır; aksi halde ~3° yakınındaki 90°
                    ' katına yapıştırır. Sonuç [0,360) aralığına sarılır.
                    Dim a0 As Double = Math.Atan2(_stampDragStartMouse.Y - cy, _stampDragStartMouse.X - cx)
                    Dim a1 As Double = Math.Atan2(e.Y - cy, e.X - cx)
                    Dim ang As Double = st0.Rotation + (a1 - a0) * 180.0 / Math.PI
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ang = Math.Round(ang / 15.0) * 15.0
                    Else
                        Dim snap = Math.Round(ang / 90.0) * 90.0
                        ' For example, 88 snaps to 90 but 85 does not. With Shift held, 37 rounds
                        ' to 30.
                        If Math.Abs(ang - snap) < 3.0 Then ang = snap
                    End If
                    ' VB's Mod keeps the sign of the value being divided, so 360 is added before
                    ' the second Mod. For example, -90 becomes 270 and 360 becomes 0.
                    ang = (ang Mod 360.0 + 360.0) Mod 360.0
                    st.Rotation = CSng(ang)
                Case Else
                    ' Screen movement is divided by zoom to get page units. Adding it to the start
                    ' position rather than the current one avoids drift building up.
                    Dim dx As Single = (e.X - _stampDragStartMouse.X) / z
                    Dim dy As Single = (e.Y - _stampDragStartMouse.Y) / z
                    st.X = st0.X + dx
                    st.Y = st0.Y + dy
            End Select

            Invalidate()
            Return True
        End If

        ' Hover feedback runs only when no button is pressed. A press that did not start a stamp
        ' drag belongs to other handlers.
        If e.Button <> MouseButtons.None Then Return False

        If TextSelectMode OrElse _inkMode Then Return False

        Dim m As StampDragMode = Nothing
        If HitTestStampMode(e.Location, m) IsNot Nothing Then
            _stampHover = True
            Select Case m
                Case StampDragMode.Resize
                    Cursor = Cursors.SizeNWSE
                Case StampDragMode.Rotate
                    Cursor = Cursors.Hand
                Case Else
                    Cursor = Cursors.SizeAll
            End Select
            Return True
        End If

        ' The cursor is reset only on the move that leaves a stamp. After that this handler stops
        ' forcing Default, so cursors set by other handlers survive.
        If _stampHover Then
            _stampHover = False
            Cursor = Cursors.Default
        End If
        Return False
    End Function

    Private Function HandleStampMouseUp(e As MouseEventArgs) As Boolean
        If _draggingStamp Is Nothing Then Return False

        Dim s = _draggingStamp
        ' The drag state is cleared before StampChanged is raised, so a subscriber that triggers
        ' more mouse handling sees no drag in progress.
        _draggingStamp = Nothing
        _stampDragMode = StampDragMode.None
        Capture = False

        ' A click without movement raises nothing.
        If _stampDragMoved Then
            _stampDragMoved = False
            StampChanged?.Invoke(s, _stampDragStartState)
        End If
        Return True
    End Function

    Private Sub RotateStampBy(stamp As StampObject, degrees As Single)
        ' The state is captured before the change so StampChanged receives both the old and the
        ' new values, as it does after a drag.
        Dim before = StampState.Capture(stamp)
        ' For example, 270 + 90 gives 0, and 0 - 90 gives 270.
        stamp.Rotation = ((stamp.Rotation + degrees) Mod 360.0F + 360.0F) Mod 360.0F
        Invalidate()
        StampChanged?.Invoke(stamp, before)
    End Sub

    Private Sub ShowStampMenu(stamp As StampObject, pt As Point)
        Dim menu = New ContextMenuStrip()
        menu.Items.Add(Localization.Tr("Open Comment"), Nothing, Sub() StampOpenRequested?.Invoke(stamp))
        menu.Items.Add(Localization.Tr("Edit Stamp..."), Nothing, Sub() StampEditRequested?.Invoke(stamp))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(Localization.Tr("Rotate Right (90") & "°)", Nothing, Sub() RotateStampBy(stamp, 90.0F))
        menu.Items.Add(Localization.Tr("Rotate Left (90") & "°)", Nothing, Sub() RotateStampBy(stamp, -90.0F))
        ' -stamp.Rotation is read when the item is clicked, not when the menu is built, so it
        ' undoes whatever rotation the stamp has at that moment.
        menu.Items.Add(Localization.Tr("Reset Rotation"), Nothing, Sub() RotateStampBy(stamp, -stamp.Rotation))
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add(Localization.Tr("Delete Stamp"), Nothing, Sub() StampDeleteRequested?.Invoke(stamp))
        AddHandler menu.Closed, Sub(sender, e) Focus()
        ' Disposal is posted with BeginInvoke so the menu is not disposed while its own Closed
        ' event is still running.
        AddHandler menu.Closed, Sub(sender, e) BeginInvoke(Sub() menu.Dispose())
        ' The menu point is the given point with _viewOffset subtracted.
        menu.Show(Me, New Point(pt.X - _viewOffset.X, pt.Y - _viewOffset.Y))
    End Sub

#End Region

#Region "STICKIES"

    ''' <summary>
    ''' These callbacks are Shared, so one subscriber receives sticky events from every page view.
    ''' </summary>
    Public Shared Property StickySelected As Action(Of StickyNoteObject)
    Public Shared Property StickyOpenRequested As Action(Of StickyNoteObject)
    Public Shared Property StickyMoved As Action(Of StickyNoteObject, PointF, PointF)
    Public Shared Property StickyDeleteRequested As Action(Of StickyNoteObject)

    '' Damgalarla aynı paylaşımlı seçili kimlik modelini ve aynı
    '' tekli seçim kuralını izler.
    '' Not öğeleri için sürükleme durumu, yalnızca taşıma (boyutlandırma yok).

    Public Shared ReadOnly Property SelectedStickyId As Guid
        Get
            ' The id is shared across views. Guid.Empty means no sticky note is selected anywhere.
            Return _selectedStickyId
        End Get
    End Property

    '''<summary>Seçili notu temizler (her yerde tek seçim).</summary>
    Public Shared Sub ClearStickySelectionGlobal()
        ' Returns early when nothing is selected. Otherwise it clears both fields before
        ' repainting the old owner, and skips the repaint if that view has been disposed.
        If _selectedStickyId = Guid.Empty Then Return
        _selectedStickyId = Guid.Empty
        Dim view = _selectedStickyView
        _selectedStickyView = Nothing
        If view IsNot Nothing AndAlso Not view.IsDisposed Then view.Invalidate()
    End Sub

    Private Sub ClearStickySelection()
        ' Clears the selection only if this view owns it, so a view never removes a selection that
        ' belongs to another page.
        If _selectedStickyView Is Me Then ClearStickySelectionGlobal()
    End Sub

    '''<summary>Bir yapışkan notu seçer.</summary>
    Public Sub SelectSticky(sticky As StickyNoteObject)
        ' Clearing first repaints the view that held the previous selection. Passing Nothing just
        ' clears.
        ClearStickySelectionGlobal()
        If sticky Is Nothing Then Return
        _selectedStickyId = sticky.Id
        _selectedStickyView = Me
        Invalidate()
    End Sub

    Private Function GetStickies() As List(Of StickyNoteObject)
        If _editorPage Is Nothing Then Return New List(Of StickyNoteObject)()
        Return _editorPage.Objects.OfType(Of StickyNoteObject)().ToList()
    End Function

    Private Function StickyIconPixels() As Single
        ' Icons keep a fixed screen size and do not follow zoom. They are 24 px at 96 DPI and 48
        ' px at 192 DPI; only their position scales.
        Return 24.0F * Math.Max(1.0F, DeviceDpi / 96.0F)
    End Function

    Private Function GetStickyScreenRect(sticky As StickyNoteObject) As RectangleF
        Dim z As Single = Math.Max(0.1F, _zoomFactor)
        Dim s As Single = StickyIconPixels()
        Return New RectangleF(sticky.X * z, sticky.Y * z, s, s)
    End Function

    Private Function HitTestSticky(pt As Point) As StickyNoteObject
        Dim stickies = GetStickies()
        For i = stickies.Count - 1 To 0 Step -1
            Dim r = GetStickyScreenRect(stickies(i))
            ' The 2 px allowance makes the small icon easier to hit. Searching from last to first
            ' picks the icon drawn on top.
            r.Inflate(2.0F, 2.0F) ' tıklama hedef payı
            If r.Contains(pt) Then Return stickies(i)
        Next
        Return Nothing
    End Function

    Private Sub DrawStickyNotes(g As Graphics)
        Dim stickies = GetStickies()
        If stickies.Count = 0 Then Return

        Dim prevSmoothing = g.SmoothingMode
        g.SmoothingMode = SmoothingMode.AntiAlias
        Try
            For Each sticky In stickies
                Dim r = GetStickyScreenRect(sticky)
                DrawStickyIcon(g, r, sticky.NoteColor)

                ' Seçim çerçevesi: kesikli dikdörtgen.
                If sticky.Id = _selectedStickyId Then
                    Dim br = r
                    ' The selection frame sits 3 px outside the icon, drawn with a 2 px dashed
                    ' pen.
                    br.Inflate(3.0F, 3.0F)
                    Using p = New Pen(Color.FromArgb(0, 103, 192), 2.0F)
                        p.DashStyle = DashStyle.Dash
                        g.DrawRectangle(p, br.X, br.Y, br.Width, br.Height)
                    End Using
                End If
            Next
        Finally
            g.SmoothingMode = prevSmoothing
        End Try
    End Sub

    '' Bir yapışkan not simgesini (kuyruklu konuşma balonu + iki satır metin)
    '' vektör olarak çizer ve `r` içine sığdırır.
    Public Shared Sub DrawStickyIcon(g As Graphics, r As RectangleF, fillColor As Color)
        ' The balloon body fills the top 66% of r, inset 6% on each side. The space below is left
        ' for the tail, whose tip stops 6% above the bottom of r.
        Dim icon = New RectangleF(r.X + r.Width * 0.06F, r.Y + r.Height * 0.08F, r.Width * 0.88F, r.Height * 0.66F)
        Using path = New GraphicsPath()
            Dim d As Single = Math.Max(1.0F, r.Width * 0.12F) * 2.0F
            path.AddArc(icon.Left, icon.Top, d, d, 180.0F, 90.0F)                          ' üst sol
            path.AddArc(icon.Right - d, icon.Top, d, d, 270.0F, 90.0F)                     ' üst sağ
            path.AddArc(icon.Right - d, icon.Bottom - d, d, d, 0.0F, 90.0F)                ' alt sağ
            ' From the bottom-right arc, the outline runs left to 45% of the width. It drops to
            ' the tail tip at 20% of the width, rises back at 25%, and ends with the bottom-left
            ' arc.
            path.AddLine(icon.Right - d, icon.Bottom, icon.Left + icon.Width * 0.45F, icon.Bottom) ' alt kenar boyunca kuyruğa
            path.AddLine(icon.Left + icon.Width * 0.45F, icon.Bottom, icon.Left + icon.Width * 0.2F, r.Bottom - r.Height * 0.06F) ' kuyruk
            path.AddLine(icon.Left + icon.Width * 0.2F, r.Bottom - r.Height * 0.06F, icon.Left + icon.Width * 0.25F, icon.Bottom)
            path.AddArc(icon.Left, icon.Bottom - d, d, d, 90.0F, 90.0F)                    ' sol alt
            path.CloseFigure()
            Using fill = New SolidBrush(fillColor)
                g.FillPath(fill, path)
            End Using
            ' The edge colour darkens each channel by 90, with a floor of 0. The three-argument
            ' FromArgb makes it opaque even if the fill colour is translucent.
            Dim edge As Color = Color.FromArgb(Math.Max(0, fillColor.R - 90), Math.Max(0, fillColor.G - 90), Math.Max(0, fillColor.B - 90))
            Using p = New Pen(edge, Math.Max(1.0F, r.Width / 18.0F))
                g.DrawPath(p, path)
            End Using

            Using lines = New Pen(edge, Math.Max(1.0F, r.Width / 16.0F))
                ' The two text strokes sit at 35% and 65% of the body height. The second line ends
                ' earlier so it looks like the end of a paragraph.
                g.DrawLine(lines, icon.Left + icon.Width * 0.22F, icon.Top + icon.Height * 0.35F, icon.Right - icon.Width * 0.22F, icon.Top + icon.Height * 0.35F)
                g.DrawLine(lines, icon.Left + icon.Width * 0.22F, icon.Top + icon.Height * 0.65F, icon.Right - icon.Width * 0.35F, icon.Top + icon.Height * 0.65F)
            End Using
        End Using
    End Sub

    Private Function HandleStickyMouseDown(e As MouseEventArgs) As Boolean
        If TextSelectMode OrElse _inkMode Then Return False

        Dim sticky = HitTestSticky(e.Location)
        If sticky Is Nothing Then
            ' A miss clears the sticky selection and returns False, so the same click can still
            ' select a stamp or reach the page.
            ClearStickySelectionGlobal()
            Return False ' bir damgaya/boş sayfaya düşer
        End If

        ' The hover tip is hidden first so it does not stay over the icon once the icon is
        ' selected, opened or dragged.
        HideStickyTip()
        StickySelected?.Invoke(sticky)
        SelectSticky(sticky)
        If e.Button = MouseButtons.Right Then
            ShowStickyMenu(sticky, e.Location)
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True

        ' Çift tıklama notu açar.
        If e.Clicks >= 2 Then
            StickyOpenRequested?.Invoke(sticky)
            Return True
        End If

        '' Sürükleme: MouseDown başlatır, MouseMove taşır, MouseUp taşındıysa bildirir.
        _draggingSticky = sticky
        _stickyDragStartMouse = e.Location
        ' The page-unit start position is the baseline for every MouseMove and the "from" value
        ' reported by StickyMoved.
        _stickyDragStartPos = New PointF(sticky.X, sticky.Y)
        _stickyDragMoved = False
        Capture = True
        Return True
    End Function

    Private Function HandleStickyMouseMove(e As MouseEventArgs) As Boolean
        If _draggingSticky IsNot Nothing Then
            Dim z As Single = Math.Max(0.1F, _zoomFactor)
            Dim dx As Single = (e.X - _stickyDragStartMouse.X) / z
            Dim dy As Single = (e.Y - _stickyDragStartMouse.Y) / z

            ' Daha önce taşınmadıysa küçük titremeleri tıklama kabul et.
            If Not _stickyDragMoved AndAlso Math.Abs(e.X - _stickyDragStartMouse.X) < 3 AndAlso
                Math.Abs(e.Y - _stickyDragStartMouse.Y) < 3 Then Return True
            _stickyDragMoved = True

            Dim s = _draggingSticky
            ' The icon's size in page units is its pixel size divided by zoom. The upper bound
            ' keeps the whole icon on the page. For example, a 612-wide page at 96 DPI and zoom 2
            ' gives nx = 612 - 12 = 600.
            Dim nx As Single = Math.Max(0.0F, _pageSizePdf.Width - StickyIconPixels() / z)
            Dim ny As Single = Math.Max(0.0F, _pageSizePdf.Height - StickyIconPixels() / z)
            ' The X and Y positions are clamped between 0 and the upper bound. If the icon is
            ' wider than the page, that bound falls to 0 and the icon is pinned to the left edge.
            s.X = Math.Max(0.0F, Math.Min(nx, _stickyDragStartPos.X + dx))
            s.Y = Math.Max(0.0F, Math.Min(ny, _stickyDragStartPos.Y + dy))
            Invalidate()
            Return True
        End If

        If e.Button <> MouseButtons.None Then Return False

        If TextSelectMode OrElse _inkMode Then Return False

        ' İmleç yapışkan simgesinin üzerindeyken el imleci ve not ipucunu göster.
        Dim sticky = HitTestSticky(e.Location)
        If sticky IsNot Nothing Then
            _stickyHover = True
            Cursor = Cursors.Hand
            ShowStickyTip(sticky)
            Return True
        End If
        If _stickyHover Then
            _stickyHover = False
            Cursor = Cursors.Default
            HideStickyTip()
        End If
        Return False
    End Function

    Private Function HandleStickyMouseUp(e As MouseEventArgs) As Boolean
        If _draggingSticky Is Nothing Then Return False

        Dim s = _draggingSticky
        _draggingSticky = Nothing
        Capture = False

        If _stickyDragMoved Then
            _stickyDragMoved = False
            ' The start and end page positions are both passed, so subscribers get the full move.
            StickyMoved?.Invoke(s, _stickyDragStartPos, New PointF(s.X, s.Y))
        End If
        Return True
    End Function

    '' Not simgesinin üzerinde gezinirken gösterilen, sahip tarafından çizilen ipucu.
    Private Shared Sub EnsureStickyTip()
        ' The tooltip and its fonts are created once and shared by all views. The fonts are made
        ' before the handlers are attached, because the Popup and Draw handlers depend on them.
        If _stickyTip IsNot Nothing Then Return
        _stickyTipFont = New Font(SystemFonts.MessageBoxFont.FontFamily, SystemFonts.MessageBoxFont.Size)
        _stickyTipTitleFont = New Font(_stickyTipFont, FontStyle.Bold)
        _stickyTip = New ToolTip() With {.OwnerDraw = True, .UseAnimation = False, .UseFading = False}
        ' With OwnerDraw set, the tip's size comes from MeasureStickyTip when it pops up, and
        ' DrawStickyTip then paints it within the bounds it is given.
        AddHandler _stickyTip.Popup, Sub(sender, e) e.ToolTipSize = MeasureStickyTip()
        AddHandler _stickyTip.Draw, Sub(sender, e) DrawStickyTip(e.Graphics, e.Bounds)
    End Sub

#End Region

End Class
