' Draws a custom sticky-note tooltip and context menu, and handles word- and line-based text
' selection, extraction and copying for one page. ShowStickyTip stores the note's title, body and
' id in shared fields, and MeasureStickyTip and DrawStickyTip read those fields, so the cache must
' be filled before the tip is measured or drawn. For text, GetVisualChars builds a cached list of
' the page's characters in reading order, and the selection is a pair of boundary indices
' (_textSelAnchor, _textSelCaret) into that list. GetSelectedLines turns the selected range into
' lines of word cells, which feed both the tab-separated plain text and the HTML table put on the
' clipboard. UpdateTextSelectionRects turns the same range into one highlight band per line and
' repaints it. TextSelectMode, TextCharProvider and TextCopyBlocked are Shared, so one setting
' applies to every page view.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Net

Partial Public Class PdfPageView
    Inherits Control

#Region "Sticky Note"

    ''' <summary>Optional provider returning (author, content) for a sticky note.
    ''' When null or when a note has no author, the tooltip title shows "Sticky Note".</summary>
    Public Shared Property StickyTooltipProvider As Func(Of StickyNoteObject, String())

    ''' <summary>Measures the tooltip content box (background + bevel + text padding).</summary>
    Private Shared Function MeasureStickyTip() As Size
        Dim fl As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix
        Dim tSize = TextRenderer.MeasureText(_stickyTipTitle, _stickyTipTitleFont, New Size(STICKY_TIP_MAX_WIDTH, 0), fl)
        ' An empty body is measured as Size.Empty, so it adds neither width nor height to the box.
        Dim bSize = If(_stickyTipBody = "",
                       Size.Empty,
                       TextRenderer.MeasureText(_stickyTipBody, _stickyTipFont, New Size(STICKY_TIP_MAX_WIDTH, 0), fl))
        ' The box is never narrower than 140 px plus padding. For example, with a 90 px title and
        ' a 200 px body, the width is 200 + 2 * STICKY_TIP_PADDING.
        Dim w = Math.Max(140, Math.Max(tSize.Width, bSize.Width)) + 2 * STICKY_TIP_PADDING
        ' The extra 8 px sits between title and body and is added only when there is a body. It
        ' matches bodyTop = title height + 8 in DrawStickyTip, so the measured and drawn layouts
        ' agree.
        Dim h = tSize.Height + (If(bSize.Height > 0, bSize.Height + 8, 0)) + 2 * STICKY_TIP_PADDING
        Return New Size(w, h)
    End Function

    ''' <summary>Draws the tooltip content box into its bounds rect using the
    ''' cached title/body.</summary>
    Private Shared Sub DrawStickyTip(g As Graphics, tipBounds As Rectangle)
        Using b As New SolidBrush(Color.FromArgb(255, 252, 214))
            g.FillRectangle(b, tipBounds)
        End Using
        Using p As New Pen(Color.FromArgb(200, 170, 40))
            ' Width and height are reduced by 1 because DrawRectangle covers one pixel beyond the
            ' given size; this keeps the border inside tipBounds.
            g.DrawRectangle(p, tipBounds.X, tipBounds.Y, tipBounds.Width - 1, tipBounds.Height - 1)
        End Using
        Dim fl As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix
        Dim content = New Rectangle(tipBounds.X + STICKY_TIP_PADDING, tipBounds.Y + STICKY_TIP_PADDING, tipBounds.Width - 2 * STICKY_TIP_PADDING, tipBounds.Height - 2 * STICKY_TIP_PADDING)
        ' The title is measured again against the real content width, so the body starts below
        ' however many lines the title wraps to.
        Dim titleSize = TextRenderer.MeasureText(_stickyTipTitle, _stickyTipTitleFont, New Size(content.Width, 0), fl)
        TextRenderer.DrawText(g, _stickyTipTitle, _stickyTipTitleFont,
                              New Rectangle(content.X, content.Y, content.Width, titleSize.Height),
                              Color.FromArgb(40, 40, 40), fl)
        If _stickyTipBody <> "" Then
            Dim bodyTop = content.Y + titleSize.Height + 8
            Using sep As New Pen(Color.FromArgb(225, 205, 120))
                ' The separator is drawn 4 px above the body, halfway through the 8 px gap
                ' reserved in MeasureStickyTip.
                g.DrawLine(sep, content.X, bodyTop - 4, content.Right, bodyTop - 4)
            End Using
            TextRenderer.DrawText(g, _stickyTipBody, _stickyTipFont,
                                  New Rectangle(content.X, bodyTop, content.Width, content.Bottom - bodyTop),
                                  Color.Black, fl)
        End If
    End Sub

    Private Sub ShowStickyTip(sticky As StickyNoteObject)
        ' If the tip for this same note is already showing, the call returns early, so hovering
        ' over one note does not keep restarting the tooltip.
        If sticky Is Nothing OrElse _stickyTipId = sticky.Id Then Return
        EnsureStickyTip()
        Dim author As String = ""
        Dim content As String = If(sticky.Text, "")
        If StickyTooltipProvider IsNot Nothing Then
            ' Any exception from the provider is ignored, and the note's own text and the default
            ' title are used instead.
            Try
                Dim info = StickyTooltipProvider(sticky)
                ' Arrays with fewer than two entries are ignored. A Nothing author still falls
                ' back to the default title, because in VB a Nothing string compares equal to "".
                If info IsNot Nothing AndAlso info.Length >= 2 Then
                    author = info(0)
                    content = If(info(1), "")
                End If
            Catch
            End Try
        End If
        If author = "" Then
            author = Localization.Tr("Sticky Note")
        End If
        If content.Length > 800 Then content = content.Substring(0, 800) & "..."   ' safety cap so a huge note can't blow the tooltip to screen size
        ' MeasureStickyTip and DrawStickyTip read these shared fields, so they are set before the
        ' tip is shown.
        _stickyTipTitle = author
        _stickyTipBody = content
        ' The id is recorded so that the early return above works, and so that HideStickyTip knows
        ' a tip is open.
        _stickyTipId = sticky.Id

        Dim boundary As RectangleF = GetStickyScreenRect(sticky)
        ' A ToolTip does not show empty text, so a single space is passed. The position is
        ' converted to control coordinates by removing the view offset, and 30000 is the
        ' display duration in milliseconds.
        _stickyTip.Show(" ", Me, CInt(boundary.Right) - _viewOffset.X + 6, CInt(boundary.Top) - _viewOffset.Y, 30000)
    End Sub

    Private Sub HideStickyTip()
        ' When no note id is recorded, nothing is shown, so repeated hide calls do nothing.
        If _stickyTipId = Nothing Then Return
        _stickyTipId = Nothing
        If _stickyTip IsNot Nothing Then
            ' Any exception from hiding the tooltip is ignored; the id has already been cleared
            ' either way.
            Try
                _stickyTip.Hide(Me)
            Catch
            End Try
        End If
    End Sub


    ' ───── Sticky context menu ─────

    Private _ctxMenuClosedAt As Integer

    ''' <summary>
    ''' A new menu is built on every call, and its handlers capture this particular sticky note.
    ''' </summary>
    Private Sub ShowStickyMenu(sticky As StickyNoteObject, location As Point)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add(Localization.Tr("Open Comment"), Nothing, Sub(s, e) StickyOpenRequested?.Invoke(sticky))
        menu.Items.Add(Localization.Tr("Delete Sticky Note"), Nothing, Sub(s, e)
                                                                           If StickyDeleteRequested IsNot Nothing Then StickyDeleteRequested.Invoke(sticky)
                                                                       End Sub)
        AddHandler menu.Closed, Sub()
                                    ' The tick count at the moment the menu closed is stored in
                                    ' _ctxMenuClosedAt.
                                    _ctxMenuClosedAt = Environment.TickCount
                                    ' Dispose is queued with BeginInvoke, so the menu is not
                                    ' disposed while its own Closed event is still running.
                                    BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
                                End Sub
        ' The location is changed into control coordinates by removing the view offset, the same
        ' way the tooltip position is computed.
        menu.Show(Me, New Point(location.X - _viewOffset.X, location.Y - _viewOffset.Y))
    End Sub

#End Region

#Region "Text Selection (words & lines)"

    ''' <summary>
    ''' Shared backing fields: one mode and one character provider are shared by every page view.
    ''' </summary>
    Private Shared _TextSelectMode As Boolean
    Private Shared _TextCharProvider As Func(Of Integer, List(Of PdfTextChar))

    Public Shared Property TextSelectMode As Boolean
        Get
            Return _TextSelectMode
        End Get
        Set(value As Boolean)
            _TextSelectMode = value
        End Set
    End Property

    Public Shared Property TextCharProvider As Func(Of Integer, List(Of PdfTextChar))
        Get
            Return _TextCharProvider
        End Get
        Set(value As Func(Of Integer, List(Of PdfTextChar)))
            _TextCharProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field for TextCopyBlocked, also shared by every page view.
    ''' </summary>
    Private Shared _TextCopyBlocked As Boolean

    ''' <summary>Reading order and line index of the characters on the page.</summary>
    Private Function GetVisualChars() As List(Of VisualChar)
        ' Once the list is built it is returned as it is; an empty list is cached as well,
        ' including the one produced after a provider failure.
        If _visualChars IsNot Nothing Then Return _visualChars
        Dim texts As List(Of PdfTextChar) = Nothing
        If TextCharProvider IsNot Nothing Then
            Try
                ' The provider receives this view's page index. If it throws, the page is treated
                ' as having no text.
                texts = TextCharProvider(_pageIndex)
            Catch
                texts = Nothing
            End Try
        End If

        Dim charList As New List(Of VisualChar)
        If texts IsNot Nothing Then
            For Each ch In texts
                Dim t = ch.Text
                ' Empty text, CR and LF carry no position for selection, so they are dropped.
                If t.Length = 0 OrElse t = vbCr OrElse t = vbLf Then Continue For
                ' Characters with a zero or negative box size could never be hit or highlighted,
                ' so they are dropped.
                If ch.Box.Width <= 0 OrElse ch.Box.Height <= 0 Then Continue For
                ' The baseline falls back to the box bottom, and the font size falls back to the
                ' box height when the reported size is 0.5 or less.
                charList.Add(New VisualChar With {
                                .Text = t,
                                .Box = ch.Box,
                                .Baseline = If(ch.BaselineY > 0, ch.BaselineY, ch.Box.Bottom),
                                .Size = If(ch.FontSize > 0.5F, ch.FontSize, ch.Box.Height),
                                .IsSpace = String.IsNullOrWhiteSpace(t)
                            })
            Next
        End If

        ' Sort by baseline and group it into a horizontal line.
        Dim rows = charList.OrderBy(Function(item) item.Baseline).ToList()
        ' lineGroups and lineBaselines stay parallel. Each line keeps the baseline of its first
        ' character, and this value is not updated as more characters join.
        Dim lineGroups As New List(Of List(Of VisualChar))
        Dim lineBaselines As New List(Of Single)
        For Each c In rows
            If lineGroups.Count > 0 AndAlso
               Math.Abs(c.Baseline - lineBaselines(lineGroups.Count - 1)) <= Math.Max(1.0F, c.Size * 0.3F) Then
                lineGroups(lineGroups.Count - 1).Add(c)
            Else
                lineGroups.Add(New List(Of VisualChar) From {c})
                lineBaselines.Add(c.Baseline)
            End If
        Next

        ' Within each line, sort by X (LTR), line index assignment.
        _visualChars = New List(Of VisualChar)
        For i = 0 To lineGroups.Count - 1
            For Each ch In lineGroups(i).OrderBy(Function(x) x.Box.Left)
                ' Line numbers follow the order of ascending baselines. A boundary index k into
                ' _visualChars means "before character k", and Count means "after the last
                ' character".
                ch.Line = i
                _visualChars.Add(ch)
            Next
        Next
        Return _visualChars
    End Function

    Public ReadOnly Property HasTextSelection As Boolean
        Get
            ' An anchor equal to the caret is only an insertion point, not a selected range.
            Return _textSelAnchor >= 0 AndAlso _textSelCaret >= 0 AndAlso _textSelAnchor <> _textSelCaret
        End Get
    End Property

    ''' <summary>Split the selection into words.
    ''' Row = horizontal line, cell = set of non-space characters, gap > 1.2× (after a space) or 0.5× the font size = cell boundary.</summary>
    Private Function GetSelectedLines() As List(Of List(Of TextCell))
        Dim lines As New List(Of List(Of TextCell))
        Dim chars = GetVisualChars()
        If chars Is Nothing OrElse Not HasTextSelection Then Return lines

        ' The selection is the half-open range [first, last). last is clamped to the list size in
        ' case the list has shrunk.
        Dim first = Math.Min(_textSelAnchor, _textSelCaret)
        Dim last = Math.Min(chars.Count, Math.Max(_textSelAnchor, _textSelCaret))
        Dim curLine As List(Of TextCell) = Nothing
        Dim cell As TextCell = Nothing
        Dim prev As VisualChar = Nothing
        Dim spaceSeen As Boolean = False
        Dim curLineIndex As Integer = -1

        For i = first To last - 1
            Dim c = chars(i)
            If c.Line <> curLineIndex Then
                ' Started another line → finalize the remaining cell of the previous line.
                If cell IsNot Nothing AndAlso cell.Text.Length > 0 Then curLine.Add(cell)
                curLine = New List(Of TextCell)
                lines.Add(curLine)
                cell = Nothing
                prev = Nothing
                spaceSeen = False
                curLineIndex = c.Line
            End If
            ' Spaces are never put into a cell. They only set spaceSeen, which raises the gap
            ' needed to split a word.
            If c.IsSpace Then
                spaceSeen = True
                Continue For
            End If
            Dim avg = Math.Max(1.0F, c.Size)
            If prev Is Nothing Then
                cell = New TextCell With {.Left = c.Box.Left, .Right = c.Box.Right}
            Else
                Dim gap = c.Box.Left - prev.Box.Right
                ' At size 10, a gap of 8 starts a new cell when no space came before it (8 > 5).
                ' After a space, the same gap keeps the cell (8 ≤ 12), and a single space is
                ' inserted into its text.
                If gap > If(spaceSeen, 1.2F, 0.5F) * avg Then
                    ' Gap too large → word boundary, create a new word.
                    curLine.Add(cell)
                    cell = New TextCell With {.Left = c.Box.Left, .Right = c.Box.Right}
                ElseIf spaceSeen OrElse gap > 0.33F * avg Then
                    cell.Text.Append(" "c)
                End If
            End If
            cell.Text.Append(c.Text)
            cell.Right = Math.Max(cell.Right, c.Box.Right)
            prev = c
            spaceSeen = False
        Next
        If cell IsNot Nothing AndAlso cell.Text.Length > 0 Then curLine.Add(cell)
        ' Lines that held only spaces ended up with no cells and are removed here.
        lines.RemoveAll(Function(lineCells) lineCells.Count = 0)
        Return lines
    End Function

    ''' <summary>Get the selected text (extracted from the PDF itself, reading order).</summary>
    Public Function GetSelectedPdfText() As String
        Dim sb As New StringBuilder()
        For Each lineCells In GetSelectedLines()
            If sb.Length > 0 Then sb.Append(Environment.NewLine)
            ' Cells are joined with tabs and lines with new lines. With no selection, the result
            ' is an empty string.
            sb.Append(String.Join(vbTab, lineCells.Select(Function(cellItem) cellItem.Text.ToString())))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Create an HTML table where the selected text is grouped into rows and columns.
    ''' This allows pasting it into Excel etc. to distinguish columns even without tabs.</summary>
    Private Function GetSelectedHtml() As String
        Dim lines = GetSelectedLines()
        Dim html As New StringBuilder()
        Dim pending As New List(Of String)
        ' Consecutive non-tabular (continuous text) rows are collected into one single-column <table>.
        Dim flushPending = Sub()
                               If pending.Count = 0 Then Return
                               html.Append("<table border=""1"" style=""border-collapse:collapse"">")
                               For Each ln In pending
                                   html.Append("<tr><td>").Append(WebUtility.HtmlEncode(ln)).Append("</td></tr>")
                               Next
                               html.Append("</table>")
                               pending.Clear()
                           End Sub
        Dim idx = 0
        Do While idx < lines.Count
            ' 1) Word count < 2 → recognized as text and moved to a non-tabular table.
            If lines(idx).Count < 2 Then
                ' Lines with a single cell are kept as plain text rows; lines with no cells were
                ' already removed in GetSelectedLines.
                pending.Add(lines(idx)(0).Text.ToString())
                idx += 1
                Continue Do
            End If
            ' Pending text rows are written out first, so the tables keep the same top-to-bottom
            ' order as the lines.
            flushPending()
            ' A) Takes a table (2 words or more) consecutive rows.
            Dim e = idx
            ' e is the end (exclusive) of the run of lines that each have two or more cells.
            Do While e < lines.Count AndAlso lines(e).Count >= 2 : e += 1 : Loop
            Dim blok = lines.Skip(idx).Take(e - idx).SelectMany(Function(lineCells) lineCells).OrderBy(Function(cellItem) cellItem.Left).ToList()

            ' B) Create X-direction column bands. Overlapping words are merged into one column.
            Dim colL As New List(Of Single), colR As New List(Of Single)
            For Each cell In blok
                Dim j = colL.Count - 1
                ' Cells sorted by Left merge into a column band when they start within 2 units of
                ' its right edge. For example, 10–40 and 41–60 become one band 10–60, while
                ' 100–130 starts a new one.
                If j >= 0 AndAlso cell.Left <= colR(j) + 2.0F Then
                    colR(j) = Math.Max(colR(j), cell.Right)
                Else
                    colL.Add(cell.Left) : colR.Add(cell.Right)
                End If
            Next

            ' C) Assign to the nearest column number, create n-column HTML table.
            html.Append("<table border=""1"" style=""border-collapse:collapse"">")
            For r = idx To e - 1
                Dim cells(colL.Count - 1) As String
                For Each cell In lines(r)
                    Dim cx = (cell.Left + cell.Right) / 2
                    Dim best = 0, bestD = Single.MaxValue
                    For j = 0 To colL.Count - 1
                        ' The distance is 0 when the cell centre lies inside a band; otherwise it
                        ' is the distance to the nearer band edge. On a tie the lower column index
                        ' wins, because the test is strict.
                        Dim d = If(cx >= colL(j) AndAlso cx <= colR(j), 0.0F, Math.Min(Math.Abs(colL(j) - cx), Math.Abs(colR(j) - cx)))
                        If d < bestD Then bestD = d : best = j
                    Next
                    Dim t = cell.Text.ToString()
                    ' Several cells that fall into the same column are joined with a space.
                    cells(best) = If(String.IsNullOrEmpty(cells(best)), t, cells(best) & " " & t)
                Next
                html.Append("<tr>")
                For Each c In cells
                    ' Columns with no cell in this row become empty cells, so every row has the
                    ' same number of columns.
                    html.Append("<td>").Append(WebUtility.HtmlEncode(If(c, ""))).Append("</td>")
                Next
                html.Append("</tr>")
            Next
            html.Append("</table>")
            idx = e
        Loop
        flushPending()
        Return html.ToString()
    End Function

    Private Shared Function ToClipboardHtml(fragment As String) As String
        Const startFrag As String = "<!--StartFragment-->", endFrag As String = "<!--EndFragment-->"
        ' This header is the Windows clipboard HTML format. Each offset is padded to 10 digits, so
        ' the header has the same length whatever the values are.
        Const headerFormat As String = "Version:0.9" & vbCrLf & "StartHTML:{0:0000000000}" & vbCrLf & "EndHTML:{1:0000000000}" & vbCrLf &
                                       "StartFragment:{2:0000000000}" & vbCrLf & "EndFragment:{3:0000000000}" & vbCrLf
        Dim enc = Encoding.UTF8
        ' Because of the fixed width, formatting with zeros gives the exact length of the final
        ' header. All offsets are counted in UTF-8 bytes, not characters.
        Dim headerLen = enc.GetByteCount(String.Format(headerFormat, 0, 0, 0, 0))
        Dim startFragment = headerLen + enc.GetByteCount("<html><head><meta charset=""utf-8""></head><body>" & startFrag)
        Dim endFragment = startFragment + enc.GetByteCount(fragment)
        Dim endHtml = endFragment + enc.GetByteCount(endFrag & "</body></html>")
        Return String.Format(headerFormat, headerLen, endHtml, startFragment, endFragment) &
               "<html><head><meta charset=""utf-8""></head><body>" & startFrag & fragment & endFrag & "</body></html>"
    End Function

    ''' <summary>Clear the text selection (raises TextSelectionChanged if there was a selection).</summary>
    Public Sub ClearTextSelection()
        ' If the selection is already cleared, the call returns without invalidating the view or
        ' raising the event.
        If _textSelAnchor < 0 AndAlso _textSelCaret < 0 Then Return
        ' This is read before the reset, so TextSelectionChanged fires only when a real range
        ' existed.
        Dim hadSel = HasTextSelection
        _textSelAnchor = -1
        _textSelCaret = -1
        _isSelectingText = False
        ' Called with the selection empty, so it builds no bands and only invalidates the old
        ' ones.
        UpdateTextSelectionRects()
        If hadSel Then RaiseEvent TextSelectionChanged(_pageIndex, False)
    End Sub

    Public Sub SelectAllText()
        Dim chars = GetVisualChars()
        If chars Is Nothing OrElse chars.Count = 0 Then Return
        _textSelAnchor = 0
        ' A caret equal to Count is the boundary after the last character, which selects the whole
        ' list.
        _textSelCaret = chars.Count
        UpdateTextSelectionRects()
        RaiseEvent TextSelectionChanged(_pageIndex, HasTextSelection)
    End Sub

    ''' <summary>When set, copying the selected text is refused.</summary>
    Public Shared Property TextCopyBlocked As Boolean
        Get
            Return _TextCopyBlocked
        End Get
        Set(value As Boolean)
            _TextCopyBlocked = value
        End Set
    End Property

    ''' <summary>Copy the selected text (cells joined by tabs) to the clipboard, also as an HTML table.</summary>
    Public Function CopySelectedText() As Boolean
        Dim text = GetSelectedPdfText()
        ' With nothing selected, the method returns False without showing any message.
        If text.Length = 0 Then Return False
        If TextCopyBlocked Then
            MessageBox.Show(FindForm(), Localization.Tr("The author of this PDF does not allow copying text."), Localization.Tr("Copy Text"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Try
            Dim d = New DataObject()
            d.SetData(DataFormats.UnicodeText, text)
            d.SetData(DataFormats.Text, text)
            d.SetData(DataFormats.Html, ToClipboardHtml(GetSelectedHtml()))   ' Create a column as an Excel/HTML table
            ' Passing True keeps the data on the clipboard after the application exits.
            Clipboard.SetDataObject(d, True)
            Return True
        Catch
            Try
                ' If building or setting the multi-format data fails, plain text alone is tried;
                ' the method returns False only if that fails too.
                Clipboard.SetText(text)
                Return True
            Catch
                Return False
            End Try
        End Try
    End Function

    ''' <summary>Calculate the offset inside/near the character boundary in the screen coordinate system (reflecting zoom). 0-based index, -1=none.</summary>
    Private Function GetTextBoundaryAt(screenPoint As Point) As Integer
        Dim charList = GetVisualChars()
        If charList Is Nothing OrElse charList.Count = 0 Then Return -1
        ' The zoom is clamped to a minimum of 0.1 so the division below can never be by zero.
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        Dim docX = screenPoint.X / zoom, docY = screenPoint.Y / zoom
        Dim bestIndex = -1, bestScore = Single.MaxValue
        For i = 0 To charList.Count - 1
            Dim b = charList(i).Box
            Dim ddx As Single = 0.0F, ddy As Single = 0.0F
            ' On each axis the distance is 0 inside the box and the distance to the nearer edge
            ' outside it.
            If docX < b.Left Then ddx = b.Left - docX Else If docX > b.Right Then ddx = docX - b.Right
            If docY < b.Top Then ddy = b.Top - docY Else If docY > b.Bottom Then ddy = docY - b.Bottom
            ' Vertical distance counts four times as much. A character 3 units above scores 12,
            ' while one 10 units to the side on the same line scores 10, so the pointer's own line
            ' wins.
            Dim score = ddy * 4.0F + ddx
            If score < bestScore Then bestScore = score : bestIndex = i
        Next
        If bestIndex < 0 Then Return -1
        ' Assign anchor/caret boundaries by judging whether the cursor is in the left/right half of the character.
        Dim b2 = charList(bestIndex).Box
        ' In the right half of the character, the boundary after it is returned. For example, with
        ' box Left 50 and Width 10, x = 56 gives bestIndex + 1.
        Return If(docX > b2.Left + b2.Width / 2.0F, bestIndex + 1, bestIndex)
    End Function

    ''' <summary>Reflect the selected band (one rect for each line) to the cache and the screen.</summary>
    Private Sub UpdateTextSelectionRects()
        ' Invalidate both the previous and the new range.
        Dim prev = _textSelRects
        ' The old list is kept in prev so its bands can be repainted after the new bands replace
        ' them.
        _textSelRects = New List(Of RectangleF)
        Dim chars = GetVisualChars()
        If chars IsNot Nothing AndAlso HasTextSelection Then
            Dim first = Math.Min(_textSelAnchor, _textSelCaret)
            Dim last = Math.Min(chars.Count, Math.Max(_textSelAnchor, _textSelCaret))
            ' Join a band rect for each line.
            Dim curLine As Integer = -1
            For i = first To last - 1
                Dim c = chars(i)
                Dim rect = LineHeightBox(c)
                ' Characters are stored line by line, so consecutive characters on the same line
                ' are unioned into a single band.
                If c.Line = curLine AndAlso _textSelRects.Count > 0 Then
                    _textSelRects(_textSelRects.Count - 1) =
                        RectangleF.Union(_textSelRects(_textSelRects.Count - 1), rect)
                Else
                    _textSelRects.Add(rect)
                    curLine = c.Line
                End If
            Next
        End If
        Dim zoom As Single = Math.Max(0.1F, _zoomFactor)
        ' The old bands are invalidated as well as the new ones, so highlight that is no longer
        ' selected gets erased.
        For Each r In prev
            Invalidate(ToScreenRect(r, zoom))
        Next
        For Each r In _textSelRects
            Invalidate(ToScreenRect(r, zoom))
        Next
    End Sub

    ''' <summary>Expand the char box to the estimated text-line height based on the baseline and font size.</summary>
    Private Shared Function LineHeightBox(c As VisualChar) As RectangleF
        ' The raw box is used when the font size or baseline is not usable.
        If c.Size <= 0.5F OrElse c.Baseline <= 0 Then Return c.Box
        ' The box can only grow: from 0.8 × size above the baseline to 0.22 × size below it. For
        ' example, a box 100–110 with baseline 108 and size 10 becomes 100–110.2.
        Dim top = Math.Min(c.Box.Top, c.Baseline - c.Size * 0.8F)
        Dim bottom = Math.Max(c.Box.Bottom, c.Baseline + c.Size * 0.22F)
        ' If the estimate is taller than 1.8 × the larger of box height and font size, the
        ' baseline is treated as inconsistent and the raw box is kept.
        If bottom - top > Math.Max(c.Box.Height, c.Size) * 1.8F Then Return c.Box
        Return RectangleF.FromLTRB(c.Box.Left, top, c.Box.Right, bottom)
    End Function

    Private Shared Function ToScreenRect(r As RectangleF, scale As Single) As Rectangle
        ' Floor and Ceiling cover partly covered pixels, and the extra 3 px margin on each side
        ' makes sure the edges of the band are repainted too.
        Return Rectangle.FromLTRB(CInt(Math.Floor(r.Left * scale)) - 3,
                                  CInt(Math.Floor(r.Top * scale)) - 3,
                                  CInt(Math.Ceiling(r.Right * scale)) + 3,
                                  CInt(Math.Ceiling(r.Bottom * scale)) + 3)
    End Function

#End Region

End Class
