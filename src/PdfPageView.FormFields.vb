Imports System.Drawing.Text
Imports System.IO.Compression
Imports TorteNix.Controls.EditorObjects.Forms
Imports TorteNix.Controls.EditorObjects.Ink
Imports TorteNix.Managers

Partial Public Class PdfPageView
    Inherits Control

    ' Índice da página exibida nesta instância da view
    '--- Suporte a campos de formulário ---

    ''' <summary>
    ''' Desenha os campos de formulário (widgets) visíveis desta página.
    ''' Campos com aparência pré-renderizada já vêm desenhados no bitmap da página; campos
    ''' alterados recebem um preenchimento branco e o valor é desenhado em GDI+,
    ''' de modo que as alterações apareçam na hora sem custo de rasterização.
    ''' </summary>
    Private Sub DrawFormFields(g As Graphics)

        Dim widgets As List(Of PdfFormWidget) = GetFormWidgets()
        If widgets Is Nothing OrElse widgets.Count = 0 Then Exit Sub

        ' Zoom is floored at 0.1 so sizes never collapse to zero.
        Dim viewScale As Single = Math.Max(0.1F, _zoomFactor)
        Dim oldMode As Drawing2D.SmoothingMode = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Try

            For Each w As PdfFormWidget In widgets

                Dim field As PdfFormField = w.Field
                Dim rect As RectangleF = GetFormScreenRect(w)

                ' O fundo branco so e pintado quando a aparencia nativa esta desatualizada
                ' (apos uma alteracao programatica); nos demais casos os bitmaps ja
                ' entregam um fundo neutro e pintar seria apenas custo extra (e causava o
                ' leve flash ao passar o mouse, quando uma aparencia hover oculta o fundo).
                Dim paintWhite As Boolean = field.IsChanged OrElse Not w.HasAppearance

                ' Enquanto o editor ativo do campo está aberto sobre ele, não mexemos no
                ' desenho do widget, evitando qualquer tremelique com a caixa de edição.
                If paintWhite AndAlso w IsNot _formEditorWidget Then
                    ' A 1px inset keeps the fill off the field border.
                    Dim inner As RectangleF = rect
                    inner.Inflate(-1.0F, -1.0F)
                    ' The white fill happens only when the value changed. A widget without an
                    ' appearance and with an unchanged value gets its value drawn straight over
                    ' the page bitmap.
                    If field.IsChanged Then g.FillRectangle(Brushes.White, inner)
                End If

                ' Realce sutil indicando que o campo é editável (visualizador com preenchimento
                ' de formulários habilitado). Pintado depois do fundo branco para aparecer por cima.
                If FormFillEnabled AndAlso ShowFormFieldHighlight AndAlso Not field.IsReadOnly AndAlso w IsNot _formEditorWidget Then
                    ' Alpha 45 keeps the page content visible under the highlight.
                    Using hi As New SolidBrush(Color.FromArgb(45, 0, 120, 215))
                        g.FillRectangle(hi, rect)
                    End Using
                End If

                If paintWhite AndAlso w IsNot _formEditorWidget Then

                    Select Case field.FieldType

                        Case PdfFormFieldType.CheckBox, PdfFormFieldType.Radio

                            DrawFormButton(g, w, rect, viewScale)

                        Case Else

                            DrawFormText(g, w, rect, viewScale)

                    End Select

                End If

            Next

        Finally
            ' The smoothing mode is restored for whatever the caller draws next.
            g.SmoothingMode = oldMode
        End Try

    End Sub

    Private Sub DrawFormText(g As Graphics, widget As PdfFormWidget, r As RectangleF, viewScale As Single)

        Dim field As PdfFormField = widget.Field
        Dim display As String = field.GetDisplayValue()
        ' The password mask keeps the value length. An empty value draws nothing.
        If field.IsPassword Then display = New String("*"c, display.Length)
        If display.Length = 0 Then Exit Sub

        ' The font size is in pixels, scaled by zoom with a minimum of 1. Example: size 12 at zoom
        ' 1.5 gives 18px.
        Dim fontSize As Single = Math.Max(1.0F, GetFormFontSize(widget) * viewScale)
        Dim pad As Single = 2.0F * viewScale
        ' Single-line text has no vertical padding because it is centered vertically. Width and
        ' height never drop below 1.
        Dim inner As New RectangleF(r.X + pad, r.Y + If(field.IsMultiline, pad, 0), Math.Max(1, r.Width - pad * 2), Math.Max(1, r.Height - If(field.IsMultiline, pad * 2, 0)))

        Using textFont As New Font("Arial", fontSize, FontStyle.Regular, GraphicsUnit.Pixel)
            Using fmt As New StringFormat

                Select Case field.Alignment

                    Case 1 : fmt.Alignment = StringAlignment.Center
                    Case 2 : fmt.Alignment = StringAlignment.Far
                    Case Else : fmt.Alignment = StringAlignment.Near

                End Select

                fmt.LineAlignment = If(field.IsMultiline, StringAlignment.Near, StringAlignment.Center)
                If Not field.IsMultiline Then fmt.FormatFlags = StringFormatFlags.NoWrap
                fmt.Trimming = StringTrimming.None

                Dim oldClip As Region = g.Clip

                Try
                    ' Intersecting with the current clip keeps text inside the widget rect without
                    ' widening any existing clip.
                    g.SetClip(r, Drawing2D.CombineMode.Intersect)
                    g.DrawString(display, textFont, Brushes.Black, inner, fmt)
                Finally
                    ' The clip is restored even if drawing fails, so later fields are not clipped
                    ' to this one.
                    g.Clip = oldClip
                    oldClip.Dispose()
                End Try

            End Using
        End Using

    End Sub

    Private Sub DrawFormButton(g As Graphics, widget As PdfFormWidget, r As RectangleF, viewScale As Single)

        ' A centered square is taken from the rect and inset by 8% (at least 1px). Example: a
        ' 20x12 rect gives side 12 at X+4, inset to about 10x10.
        Dim side As Single = Math.Min(r.Width, r.Height)
        Dim box As New RectangleF(r.X + (r.Width - side) / 2.0F, r.Y + (r.Height - side) / 2.0F, side, side)
        box.Inflate(-Math.Max(1.0F, side * 0.08F), -Math.Max(1.0F, side * 0.08F))

        Using pen As New Pen(Color.FromArgb(90, 90, 90), Math.Max(1.0F, viewScale * 0.75F))

            If widget.Field.FieldType = PdfFormFieldType.Radio Then

                g.DrawEllipse(pen, box)

                If widget.IsOn Then
                    Dim inner As RectangleF = box
                    ' Insetting by 28% on each side leaves a dot 44% of the box size.
                    inner.Inflate(-box.Width * 0.28F, -box.Height * 0.28F)
                    g.FillEllipse(Brushes.Black, inner)
                End If

            Else

                g.DrawRectangle(pen, box.X, box.Y, box.Width, box.Height)

                If widget.IsOn Then

                    Using tick As New Pen(Color.Black, Math.Max(1.5F, box.Width * 0.12F))
                        tick.StartCap = Drawing2D.LineCap.Round
                        tick.EndCap = Drawing2D.LineCap.Round
                        tick.LineJoin = Drawing2D.LineJoin.Round
                        ' The tick points are fractions of the box, so the mark scales with the
                        ' field.
                        g.DrawLines(tick, New PointF() {New PointF(box.X + box.Width * 0.2F, box.Y + box.Height * 0.52F), New PointF(box.X + box.Width * 0.42F, box.Y + box.Height * 0.75F), New PointF(box.X + box.Width * 0.8F, box.Y + box.Height * 0.25F)})
                    End Using

                End If

            End If

        End Using

    End Sub

    ''' <summary>
    ''' Tratamento de mouse para o preenchimento de formulários. Retorna True quando o evento
    ''' é consumido pela camada de formulários (botões/opções alternam o valor, combos abrem
    ''' o menu de opções e campos de texto iniciam a edição inline).
    ''' </summary>
    Private Function HandleFormMouseDown(e As MouseEventArgs) As Boolean

        Dim widget As PdfFormWidget = Nothing

        If FormFillEnabled Then widget = HitTestFormWidget(e.Location)

        ' Encerra/aplica um campo de texto em edição se o clique ocorreu fora dele
        If _activeFormEditorView IsNot Nothing AndAlso (widget Is Nothing OrElse widget IsNot _activeFormEditorView._formEditorWidget) Then CommitActiveFormEditor()

        If widget Is Nothing Then Return False

        ' Apenas o botão esquerdo do mouse interage com os campos.
        If e.Button <> MouseButtons.Left Then Return True
        If widget.Field.IsReadOnly Then Return True
        If FormEditAllowed IsNot Nothing AndAlso Not FormEditAllowed.Invoke() Then Return True

        Dim field As PdfFormField = widget.Field

        Select Case field.FieldType

            Case PdfFormFieldType.Text

                ' Campos de texto editam inline.
                BeginFormEdit(widget)

            Case PdfFormFieldType.CheckBox

                ' A checkbox toggles between "Off" and this widget's on state.
                SetFormValue(field, If(widget.IsOn, "Off", widget.OnState))

            Case PdfFormFieldType.Radio

                ' A radio always sets its own on state, so clicking an already selected radio
                ' changes nothing because SetFormValue ignores equal values.
                SetFormValue(field, widget.OnState)

            Case PdfFormFieldType.Combo, PdfFormFieldType.List

                ShowFormChoiceMenu(widget)

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Troca o cursor do mouse quando paira sobre campos de formulário editáveis.
    ''' </summary>
    Private Function HandleFormMouseMove(e As MouseEventArgs) As Boolean

        ' The cursor is only updated when no button is held, so drags are left alone.
        If e.Button <> MouseButtons.None OrElse Not FormFillEnabled Then Return False

        Dim widget As PdfFormWidget = HitTestFormWidget(e.Location)

        If widget Is Nothing Then

            ' _formHover restores the cursor once on leaving a field instead of on every move.
            If _formHover Then
                _formHover = False
                Cursor = Cursors.Default
            End If

            Return False

        End If

        _formHover = True

        If widget.Field.IsReadOnly Then
            Cursor = Cursors.Default
        Else
            Select Case widget.Field.FieldType
                Case PdfFormFieldType.Text
                    Cursor = Cursors.IBeam
                Case Else
                    Cursor = Cursors.Hand
            End Select
        End If

        Return True

    End Function

    ''' <summary>
    ''' Aplica um novo valor a um campo, comunicando a mudança para regenerar a aparência.
    ''' </summary>
    Private Sub SetFormValue(field As PdfFormField, newValue As String)

        ' An ordinal comparison means an unchanged value causes no repaint and no
        ' FormValueChanged.
        If String.Equals(field.Value, newValue, StringComparison.Ordinal) Then Exit Sub

        field.Value = newValue
        Invalidate()

        FormValueChanged?.Invoke(field)

    End Sub

    ''' <summary>
    ''' Exibe um menu de contexto com as opções de uma caixa de combinação/lista.
    ''' </summary>
    Private Sub ShowFormChoiceMenu(widget As PdfFormWidget)

        Dim field As PdfFormField = widget.Field
        If field.Options.Count = 0 Then Exit Sub

        Dim menu As New ContextMenuStrip()

        For Each opt As PdfFormOption In field.Options

            Dim itemText As String = opt.DisplayText
            ' A blank option is shown as a space so it still gets a row.
            If itemText = "" Then itemText = " "

            Dim item As New ToolStripMenuItem(itemText) With {
                .Checked = String.Equals(field.Value, opt.ExportValue, StringComparison.Ordinal)
            }

            ' Each handler captures the option from its own iteration.
            AddHandler item.Click, Sub() SetFormValue(field, opt.ExportValue)
            menu.Items.Add(item)

        Next

        AddHandler menu.Closed, Sub()
                                    Invalidate()
                                    BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
                                End Sub
        Dim screenRect As RectangleF = GetFormScreenRect(widget)
        ' The menu is at least as wide as the field, with a minimum of 60px.
        menu.MinimumSize = New Size(Math.Max(60, CInt(screenRect.Width)), 0)
        ' Screen rects are in content coordinates, and subtracting _viewOffset gives client
        ' coordinates. The menu opens under the field.
        menu.Show(Me, New Point(CInt(screenRect.Left) - _viewOffset.X, CInt(screenRect.Bottom) - _viewOffset.Y))

    End Sub

    ''' <summary>
    ''' Inicia a edição inline de um campo de texto, sobrepondo um TextBox posicionado
    ''' exatamente sobre a área de aparência do campo.
    ''' </summary>
    Public Sub BeginFormEdit(widget As PdfFormWidget)

        If widget Is Nothing OrElse widget.PageIndex <> _pageIndex Then Exit Sub
        If widget.Field.FieldType <> PdfFormFieldType.Text OrElse widget.Field.IsReadOnly Then Exit Sub

        ' Any editor open in any view is committed first, and then this view's own editor is
        ' closed.
        CommitActiveFormEditor()
        CloseFormEditor(True)

        Dim field As PdfFormField = widget.Field

        Dim tb As New TextBox With {
            .Multiline = field.IsMultiline,
            .AcceptsReturn = field.IsMultiline,
            .WordWrap = True,
            .ScrollBars = ScrollBars.None,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .ForeColor = Color.Black,
            .Text = field.Value
        }

        ' The mask is applied only to single-line editors.
        If field.IsPassword AndAlso Not field.IsMultiline Then tb.UseSystemPasswordChar = True
        ' MaxLength 0 or less leaves the TextBox default.
        If field.MaxLength > 0 Then tb.MaxLength = field.MaxLength

        Select Case field.Alignment

            Case 1 : tb.TextAlign = HorizontalAlignment.Center
            Case 2 : tb.TextAlign = HorizontalAlignment.Right

        End Select

        ' The same scaling as DrawFormText is used, but with a 6px minimum so the editor stays
        ' legible.
        tb.Font = New Font("Arial", Math.Max(6.0F, GetFormFontSize(widget) * Math.Max(0.1F, _zoomFactor)), FontStyle.Regular, GraphicsUnit.Pixel)

        ' Tab is marked as an input key so KeyDown receives it instead of focus moving to the next
        ' control.
        AddHandler tb.PreviewKeyDown, Sub(sender, args) If args.KeyCode = Keys.Tab Then args.IsInputKey = True
        AddHandler tb.KeyDown, AddressOf FormEditor_KeyDown
        ' The guard keeps a stale box from closing a newer editor, and stops the LostFocus raised
        ' during removal from closing twice.
        AddHandler tb.LostFocus, Sub() If _formEditor Is tb Then CloseFormEditor(True)

        _formEditor = tb
        _formEditorWidget = widget
        ' This is shared, so only one inline editor is open across all page views.
        _activeFormEditorView = Me
        Controls.Add(tb)
        PositionFormEditor()
        tb.BringToFront()
        tb.Focus()
        ' The caret is placed at the end of the existing text.
        tb.SelectionStart = tb.TextLength

        ' The repaint makes DrawFormFields skip this widget while the editor covers it.
        Invalidate()

    End Sub

    Private Sub PositionFormEditor()

        If _formEditor Is Nothing OrElse _formEditorWidget Is Nothing Then Exit Sub

        Dim r As RectangleF = GetFormScreenRect(_formEditorWidget)
        Dim x As Integer = CInt(r.X) - _viewOffset.X
        Dim y As Integer = CInt(r.Y) - _viewOffset.Y
        ' The editor is at least 20x10px even for tiny fields.
        Dim editorWidth As Integer = Math.Max(20, CInt(r.Width))
        Dim editorHeight As Integer = Math.Max(10, CInt(r.Height))

        If _formEditor.Multiline Then

            _formEditor.SetBounds(x, y, editorWidth, editorHeight)

        Else

            ' A single-line box keeps its font-derived height and is centered vertically. Example:
            ' field 30px and box 20px give Top = y + 5.
            _formEditor.SetBounds(x, y, editorWidth, _formEditor.Height)
            _formEditor.Top = y + (editorHeight - _formEditor.Height) \ 2

        End If

    End Sub

    Private Sub FormEditor_KeyDown(sender As Object, e As KeyEventArgs)

        If _formEditorWidget Is Nothing Then Exit Sub

        Select Case e.KeyCode

            Case Keys.Escape
                e.SuppressKeyPress = True
                e.Handled = True
                CloseFormEditor(False)
            Case Keys.Enter
                ' Enter commits single-line fields. In multiline fields it inserts a newline
                ' unless Ctrl is held.
                If Not (_formEditorWidget.Field.IsMultiline AndAlso Not e.Control) Then
                    e.SuppressKeyPress = True
                    e.Handled = True
                    CloseFormEditor(True)
                End If
            Case Keys.Tab

                e.SuppressKeyPress = True
                e.Handled = True

                ' The widget is kept before closing, because CloseFormEditor clears
                ' _formEditorWidget. Navigation goes forward unless Shift is held.
                Dim nextOne As PdfFormWidget = _formEditorWidget

                CloseFormEditor(True)

                FormNavigate?.Invoke(nextOne, Not e.Shift)


        End Select

    End Sub

    Private Sub CloseFormEditor(commit As Boolean)

        ' Both fields are cleared before the TextBox is removed. Removing the focused box raises
        ' LostFocus, and the handler's "_formEditor Is tb" check then stops a second close.
        Dim tb As TextBox = _formEditor
        Dim widget As PdfFormWidget = _formEditorWidget

        If tb Is Nothing Then Exit Sub

        _formEditor = Nothing
        _formEditorWidget = Nothing

        ' The shared reference is cleared only when this view owns it.
        If ReferenceEquals(_activeFormEditorView, Me) Then _activeFormEditorView = Nothing

        If commit AndAlso widget IsNot Nothing Then

            Dim newValue As String = tb.Text

            ' FormValueChanged fires only on a real change.
            If Not String.Equals(newValue, widget.Field.Value, StringComparison.Ordinal) Then
                widget.Field.Value = newValue
                FormValueChanged?.Invoke(widget.Field)
            End If

        End If

        Try
            Controls.Remove(tb)
            ' The font was created in BeginFormEdit and belongs to this editor.
            tb.Font.Dispose()
            tb.Dispose()
        Catch
        End Try

        Invalidate()

    End Sub

    ' Cor do preview de tinta
    Public Shared Property InkPreviewColor As Color

    ' Largura mínima da linha de preview durante o desenho
    Public Shared Property InkPreviewWidth As Single

    ' Opacidade do preview (0-255)
    Public Shared Property InkPreviewOpacity As Integer

    ' Habilita hit-test, retângulo de seleção e movimentação de objetos Ink
    Public Shared Property InkSelectionEnabled As Boolean

    ' Evento disparado ao finalizar o desenho de um traço de tinta (mouse up)

    ' Evento disparado ao selecionar ou desselecionar um objeto Ink

    ' Evento disparado ao finalizar o movimento de um objeto Ink

    ' Controla se a página está em modo de desenho de tinta

    ' True enquanto o usuário está arrastando o mouse para desenhar

    ' Pontos do traço atual em coordenadas da página PDF

    ' Guid do objeto Ink atualmente selecionado 

    ' Objeto Ink sendo movimentado pelo usuário (no mouse down)

    ' Strokes originais do objeto sendo movimentado, usados para cancelar o movimento

    ' True se o mouse se moveu de fato durante o drag (diferencia click de move)

    ' Objeto Ink sendo redimensionado pelo usuário (arrastando uma alça)

    ' Strokes originais do objeto sendo redimensionado, usados para cancelar o resize

    ' Liga/desliga o modo de desenho de tinta; ao desligar, descarta o traço em andamento
    Public Property InkMode As Boolean
        Get
            Return _inkMode
        End Get
        Set(value As Boolean)
            _inkMode = value
            ' Turning ink mode off mid-stroke discards the stroke.
            If Not value AndAlso _isDrawingInk Then
                _isDrawingInk = False
                _inkPoints.Clear()
                Invalidate()
            End If
        End Set
    End Property

    ' Converte PDF BL para coordenadas de tela (Top Left, zoom aplicado)
    Private Function InkPdfToScreen(p As PointF) As PointF
        Dim viewScale As Single = Math.Max(0.1F, _zoomFactor)
        ' PDF Y runs from the bottom, so it is flipped. Example: page height 792, y 700, zoom 2
        ' gives screen y 184.
        Return New PointF(p.X * viewScale, (_pageSizePdf.Height - p.Y) * viewScale)
    End Function

    ' Retorna o bounding box do objeto em coordenadas de tela com padding 
    ' proporcional à espessura da linha (mínimo 4px)
    Private Function InkScreenBounds(ink As InkObject) As RectangleF
        Dim r As RectangleF = ink.GetBounds()
        Dim viewScale As Single = Math.Max(0.1F, _zoomFactor)
        ' Example: line width 4 at zoom 2 gives 4 + 3 = 7px of padding.
        Dim pad As Single = Math.Max(4.0F, ink.LineWidth * viewScale / 2.0F + 3.0F)
        ' The screen top comes from the PDF top edge, Y + Height.
        Return New RectangleF(r.X * viewScale - pad, (_pageSizePdf.Height - r.Y - r.Height) * viewScale - pad, r.Width * viewScale + pad * 2, r.Height * viewScale + pad * 2)
    End Function

    ' Invalida a área do objeto Ink (com margem de 4px) para forçar o repaint
    Private Sub InvalidateInk(ink As InkObject)
        If ink Is Nothing Then Exit Sub
        Dim r As RectangleF = InkScreenBounds(ink)
        r.Inflate(4, 4)
        Invalidate(Rectangle.Round(r))
    End Sub

    ' Retorna o objeto ink selecionado
    Public ReadOnly Property SelectedInk As InkObject
        Get
            Return GetSelectedInk()
        End Get
    End Property

    ' Procura na página o objeto Ink cujo Id corresponde à seleção atual
    Private Function GetSelectedInk() As InkObject
        If _editorPage Is Nothing OrElse Not _selectedInkId.HasValue Then Return Nothing

        For Each obj As EditorObject In _editorPage.Objects
            Dim ink As InkObject = TryCast(obj, InkObject)
            ' Returns Nothing if the selected object is no longer on the page.
            If ink IsNot Nothing AndAlso ink.Id = _selectedInkId.Value Then Return ink
        Next

        Return Nothing
    End Function

    ' Limpa a seleção de ink
    Private Sub ClearInkSelection()
        _selectedInkId = Nothing
        _movingInk = Nothing
        _resizingInk = Nothing
        _inkMoved = False
    End Sub

    ' Cancela qualquer operação de ink em andamento (desenho, resize ou move)
    Private Sub CancelInkInteraction()
        If _isDrawingInk Then
            _isDrawingInk = False
            _inkPoints.Clear()
            Capture = False
            Invalidate()
        End If

        ' The saved stroke list is put back to undo the resize. Move is undone the same way below.
        If _resizingInk IsNot Nothing AndAlso _inkResizeStartStrokes IsNot Nothing Then
            _resizingInk.Strokes = _inkResizeStartStrokes
            _resizingInk = Nothing
            Capture = False
            Invalidate()
        End If

        If _movingInk IsNot Nothing AndAlso _inkMoveStartStrokes IsNot Nothing Then
            _movingInk.Strokes = _inkMoveStartStrokes
            _movingInk = Nothing
            Capture = False
            Invalidate()
        End If
    End Sub

    ' Calcula as posições em tela das 8 alças de resize do ink
    Private Function GetInkHandlePoints(ink As InkObject) As Dictionary(Of RectangleDragHandle, PointF)
        Dim r As RectangleF = InkScreenBounds(ink)
        Dim midX As Single = r.Left + r.Width / 2.0F
        Dim midY As Single = r.Top + r.Height / 2.0F
        Return New Dictionary(Of RectangleDragHandle, PointF) From {{RectangleDragHandle.TopLeft, New PointF(r.Left, r.Top)}, {RectangleDragHandle.TopCenter, New PointF(midX, r.Top)}, {RectangleDragHandle.TopRight, New PointF(r.Right, r.Top)}, {RectangleDragHandle.MiddleLeft, New PointF(r.Left, midY)}, {RectangleDragHandle.MiddleRight, New PointF(r.Right, midY)}, {RectangleDragHandle.BottomLeft, New PointF(r.Left, r.Bottom)}, {RectangleDragHandle.BottomCenter, New PointF(midX, r.Bottom)}, {RectangleDragHandle.BottomRight, New PointF(r.Right, r.Bottom)}}
    End Function

    ' Verifica se o ponto de tela está sobre alguma alça de resize
    Private Function GetInkHandleAt(ink As InkObject, screenPoint As Point) As RectangleDragHandle
        If ink Is Nothing Then Return RectangleDragHandle.None
        ' Half the hit size is allowed on each side of a handle's center.
        Dim hitSize As Single = GetHandleHitSize() / 2.0F

        For Each entry In GetInkHandlePoints(ink)
            If Math.Abs(screenPoint.X - entry.Value.X) <= hitSize AndAlso Math.Abs(screenPoint.Y - entry.Value.Y) <= hitSize Then Return entry.Key
        Next

        Return RectangleDragHandle.None
    End Function

    ' Escala os strokes de tinta em coordenadas de página proporcionalmente, sem deixar o
    ' retângulo menor que 2pt, de modo que o bounding box original 
    ' corresponda ao retangulo arrastado pela alça selecionada.
    Private Function ScaleInkStrokes(source As List(Of List(Of PointF)), startBounds As RectangleF, dragHandle As RectangleDragHandle, dx As Single, dy As Single) As List(Of List(Of PointF))
        Dim startLeft As Single = startBounds.Left
        Dim startRight As Single = startBounds.Right
        Dim startTop As Single = startBounds.Top
        Dim startBottom As Single = startBounds.Bottom
        Dim newLeft As Single = startLeft
        Dim newRight As Single = startRight
        Dim newTop As Single = startTop
        Dim newBottom As Single = startBottom

        Select Case dragHandle
            Case RectangleDragHandle.TopLeft, RectangleDragHandle.MiddleLeft, RectangleDragHandle.BottomLeft
                ' The rectangle never gets narrower than 2pt. Example: left 10, right 50, dx +45
                ' gives newLeft 48, not 55.
                newLeft = Math.Min(startLeft + dx, startRight - 2.0F)
            Case RectangleDragHandle.TopRight, RectangleDragHandle.MiddleRight, RectangleDragHandle.BottomRight
                newRight = Math.Max(startRight + dx, startLeft + 2.0F)
        End Select

        Select Case dragHandle
            Case RectangleDragHandle.TopLeft, RectangleDragHandle.TopCenter, RectangleDragHandle.TopRight
                ' RectangleF.Bottom is the larger Y, which is the visual top in PDF coordinates (Y
                ' grows upward), so top handles move newBottom and bottom handles move newTop.
                newBottom = Math.Max(startBottom + dy, startTop + 2.0F)
            Case RectangleDragHandle.BottomLeft, RectangleDragHandle.BottomCenter, RectangleDragHandle.BottomRight
                newTop = Math.Min(startTop + dy, startBottom - 2.0F)
        End Select

        Dim originalWidth As Single = startRight - startLeft
        Dim originalHeight As Single = startBottom - startTop
        ' A width or height of 0.5pt or less keeps scale 1, so the points are only translated and
        ' never divided by a near-zero size. Example: width 100 dragged 50 to the right gives
        ' scale 1.5, so a point 20 from the left ends up 30 from newLeft.
        Dim scaleX As Single = If(originalWidth > 0.5F, (newRight - newLeft) / originalWidth, 1.0F)
        Dim scaleY As Single = If(originalHeight > 0.5F, (newBottom - newTop) / originalHeight, 1.0F)
        Dim result As New List(Of List(Of PointF))()

        For Each stroke In source
            Dim scaledStroke As New List(Of PointF)(stroke.Count)

            For Each point In stroke
                scaledStroke.Add(New PointF(newLeft + (point.X - startLeft) * scaleX, newTop + (point.Y - startTop) * scaleY))
            Next

            result.Add(scaledStroke)
        Next

        Return result
    End Function

    ' Encontra o objeto Ink cujo traço passa mais próximo do ponto de tela informado.
    Private Function FindInkAt(screenPoint As Point) As InkObject
        If _editorPage Is Nothing Then Return Nothing
        Dim viewScale As Single = Math.Max(0.1F, _zoomFactor)
        Dim testPoint As New PointF(CSng(screenPoint.X), CSng(screenPoint.Y))

        ' The search goes in reverse so the topmost object wins.
        For i As Integer = _editorPage.Objects.Count - 1 To 0 Step -1

            Dim ink As InkObject = TryCast(_editorPage.Objects(i), InkObject)
            If ink Is Nothing Then Continue For
            ' A cheap bounds test runs before per-segment distance checks.
            If Not InkScreenBounds(ink).Contains(testPoint) Then Continue For

            ' Hit tolerance is half the scaled line width plus 3, with a minimum of 5px.
            Dim hitWidth As Single = Math.Max(5.0F, ink.LineWidth * viewScale / 2.0F + 3.0F)

            For Each stroke In ink.Strokes

                ' A single-point stroke is tested as a square around the point. An empty stroke is
                ' skipped by the loop below.
                If stroke.Count = 1 Then

                    Dim dp As PointF = InkPdfToScreen(stroke(0))

                    If Math.Abs(dp.X - testPoint.X) <= hitWidth AndAlso Math.Abs(dp.Y - testPoint.Y) <= hitWidth Then Return ink

                    Continue For

                End If

                For j As Integer = 1 To stroke.Count - 1

                    Dim p1 As PointF = InkPdfToScreen(stroke(j - 1))
                    Dim p2 As PointF = InkPdfToScreen(stroke(j))
                    If DistancePointToSegment(testPoint, p1, p2) <= hitWidth Then Return ink

                Next

            Next

        Next

        Return Nothing
    End Function

End Class
