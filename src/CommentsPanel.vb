' Shows a document's comments as a vertical list of cards under a header that holds a title with a
' count, a search box, and filter and menu buttons. The owner passes items in through SetItems.
' RebuildList turns each item that passes both the search text and the author, type and page
' filters into a CommentCard, and LayoutCard positions each card's children by their string tags.
' Clicks, replies, edits and deletions are reported only through events, and the owner pushes an
' updated list back. One inline editor at a time is tracked by _editorKey, and while it holds
' drafted text, SetItems stores new items without rebuilding.
Imports System.Drawing.Drawing2D

''' <summary>
''' A collapsible, filterable list of comments. The owner (the viewer) supplies items via
''' <see cref="SetItems"/> in display order and reacts to events; the panel only draws and
''' filters, and never resorts - the owner's order stays untouched.
''' </summary>
Public Class CommentsPanel
    Inherits UserControl

    ''' <summary>The user clicked a comment card (used to sync selection).</summary>
    Public Event ItemClicked(item As CommentPanelItem)
    ''' <summary>
    ''' ReplyPosted is raised only when the trimmed reply text is non-empty. CommentTextEdited is
    ''' raised even when the trimmed text is empty, so the owner receives cleared text too.
    ''' </summary>
    Public Event ReplyPosted(item As CommentPanelItem, text As String)
    Public Event CommentTextEdited(item As CommentPanelItem, text As String)
    ''' <summary>
    ''' Raised only after the user confirms the Yes/No prompt from a reply's context menu.
    ''' </summary>
    Public Event ReplyDeleted(item As CommentPanelItem, reply As CommentReply)
    Public Event SetAuthorRequested()
    Public Event CloseRequested()

    Private ReadOnly header As New Panel()
    Private ReadOnly lblTitle As New Label()
    Private ReadOnly btnMenu As New Label()
    Private ReadOnly btnFilter As New Label()
    ''' <summary>
    ''' Author and type filters are Nothing when inactive, and the page filter uses -1 for the same
    ''' purpose. All three combine with AND in PassesFilters.
    ''' </summary>
    Private _filterAuthor As String = Nothing
    Private _filterType As String = Nothing
    Private _filterPage As Integer = -1
    Private ReadOnly btnClose As New Label()
    Private ReadOnly txtFilter As New TextBox()
    Private ReadOnly list As New FlowLayoutPanel()
    Private ReadOnly lblEmpty As New Label()

    ''' <summary>
    ''' Holds the owner's items in display order. Cards are rebuilt from this list, and the filter
    ''' submenus and the title count read it directly.
    ''' </summary>
    Private _items As New List(Of CommentPanelItem)
    Private _activeKey As String = ""
    ''' <summary>
    ''' Key of the card whose inline editor is open, or "" when none is open. It is cleared before
    ''' the editor's events are raised, which lets the owner's SetItems call rebuild immediately.
    ''' </summary>
    Private _editorKey As String = ""
    Private _editorIsReply As Boolean = False

    Public Sub New()
        BackColor = Color.White
        DoubleBuffered = True

        header.Dock = DockStyle.Top
        header.BackColor = Color.White
        lblTitle.AutoSize = True
        lblTitle.Text = Tr("Comments")
        ' The close and menu labels show single Unicode glyphs rather than text.
        btnClose.Text = ChrW(&H2715)
        btnClose.AutoSize = True
        btnClose.Cursor = Cursors.Hand
        AddHandler btnClose.Click, Sub() RaiseEvent CloseRequested()
        btnMenu.Text = ChrW(&H22EF)
        btnMenu.AutoSize = True
        btnMenu.Cursor = Cursors.Hand
        AddHandler btnMenu.Click, AddressOf ShowHeaderMenu
        btnFilter.Text = Tr("Filter ") & ChrW(&H25BE)
        btnFilter.AutoSize = True
        btnFilter.Cursor = Cursors.Hand
        AddHandler btnFilter.Click, AddressOf ShowFilterMenu
        txtFilter.BorderStyle = BorderStyle.FixedSingle
        ' Search runs on every keystroke, because each text change rebuilds the whole card list.
        Call New ToolTip().SetToolTip(txtFilter, Tr("Search comments"))
        AddHandler txtFilter.TextChanged, Sub() RebuildList()
        header.Controls.Add(lblTitle)
        header.Controls.Add(btnMenu)
        header.Controls.Add(btnFilter)
        header.Controls.Add(btnClose)
        header.Controls.Add(txtFilter)

        list.Dock = DockStyle.Fill
        list.FlowDirection = FlowDirection.TopDown
        list.WrapContents = False
        list.AutoScroll = True
        list.BackColor = Color.White

        lblEmpty.AutoSize = False
        lblEmpty.ForeColor = Color.FromArgb(&H78, &H78, &H78)
        lblEmpty.TextAlign = ContentAlignment.TopCenter
        lblEmpty.Text = Tr("No comments in this document.")

        ' The Fill list is added before the Top header so that docking gives the header its strip
        ' first and the list fills only what remains.
        Controls.Add(list)
        Controls.Add(header)

        ' A resize moves the right-aligned header buttons, stretches the search box and re-widths
        ' the cards.
        AddHandler Me.Resize, Sub()
                                  LayoutHeaderAndCards()
                              End Sub
        ' FlowLayoutPanel doesn't always reflow when its width shrinks, so widen cards on resize.
        AddHandler list.Resize, Sub() UpdateCardWidths()
    End Sub

    ''' <summary>A font change (zoom) resizes every element derived from the font size.</summary>
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ' Cards hold fonts derived from the panel font when they are created, so the list must be
        ' rebuilt rather than merely relaid out.
        LayoutHeaderAndCards()
        RebuildList()
    End Sub

    Private ReadOnly Property Unit As Integer
        Get
            ' Base spacing step for every margin and offset, at one third of the font height with
            ' a floor of 4. For example, a Font.Height of 15 gives 5, and a Font.Height of 9 gives
            ' 4.
            Return Math.Max(4, Font.Height \ 3)
        End Get
    End Property

    ''' <summary>Replace the item list with a reordered/updated list. Keeps the active item.</summary>
    Public Sub SetItems(items As List(Of CommentPanelItem))
        ' Whitespace-only drafts do not count as text. Without a real draft, the editor is dropped
        ' and the new list is shown at once.
        If _editorKey <> "" AndAlso EditorHasText() Then
            ' The user is busy with a drafted reply/edit. Applying the new annotation list would
            ' rebuild the card and wipe the draft, so defer it and apply it once the editor is
            ' committed or cancelled (which goes through here again with _editorKey cleared).
            _items = If(items, New List(Of CommentPanelItem))
            ' Refreshes only the count and the filter-button look. The later rebuild in
            ' CloseEditors reads the stored _items.
            UpdateTitle()
            Return
        End If
        _editorKey = ""
        _items = If(items, New List(Of CommentPanelItem))
        RebuildList()
    End Sub

    ''' <summary>The key of the comment to highlight (and scroll to).</summary>
    Public Property ActiveKey As String
        Get
            Return _activeKey
        End Get
        Set(value As String)
            ' Nothing is normalised to "", which OnPaint treats as no selection. Every card is
            ' invalidated so that the previously active card loses its band and the new one gains
            ' it.
            _activeKey = If(value, "")
            For Each c As Control In list.Controls
                c.Invalidate()
            Next
        End Set
    End Property

    ''' <summary>
    ''' Searches only the cards currently shown, so an item hidden by the search text or a filter
    ''' returns Nothing.
    ''' </summary>
    Private Function FindCard(key As String) As CommentCard
        For Each c As Control In list.Controls
            Dim card = TryCast(c, CommentCard)
            If card IsNot Nothing AndAlso card.Item.Key = key Then Return card
        Next
        Return Nothing
    End Function

    ''' <summary>Highlight the given comment and bring it into view.</summary>
    Public Sub ShowItem(key As String)
        ' If a draft is open but holds nothing real yet, close it so the requested card is reachable.
        If _editorKey <> "" AndAlso _editorKey <> key AndAlso Not EditorHasText() Then CloseEditors(True)
        ' The key is set before the lookup, so the highlight applies even if the card cannot be
        ' found.
        ActiveKey = key
        Dim card = FindCard(key)
        ' The card may not be in the list yet; rebuild and retry once.
        If card Is Nothing AndAlso _editorKey = "" Then
            RebuildList()
            card = FindCard(key)
            ActiveKey = key ' RebuildList preserves it, but keep it explicit
        End If
        If card IsNot Nothing Then list.ScrollControlIntoView(card)
    End Sub

    ''' <summary>Scroll to and open the inline editor for the given comment.</summary>
    Public Sub BeginEditText(key As String)
        ' Clearing the search box fires TextChanged and rebuilds the list, so the target card is
        ' not hidden by the search.
        If txtFilter.Text.Length > 0 Then txtFilter.Text = ""
        ' Author, type and page filters are also reset so the target card is in the list before
        ' the editor opens.
        If IsFilterActive() Then
            _filterAuthor = Nothing : _filterType = Nothing : _filterPage = -1
            RebuildList()
        End If
        ' If a draft is open but holds nothing real yet, close it so the requested card is reachable.
        If _editorKey <> "" AndAlso _editorKey <> key AndAlso Not EditorHasText() Then CloseEditors(True)
        ActiveKey = key
        Dim card = FindCard(key)
        ' The card may not be in the list yet; rebuild and retry once.
        If card Is Nothing AndAlso _editorKey = "" Then
            RebuildList()
            card = FindCard(key)
        End If
        ' Items that do not allow text edits are not scrolled to or opened here, although they
        ' still become active.
        If card IsNot Nothing AndAlso card.Item.CanEditText Then
            list.ScrollControlIntoView(card)
            OpenEditor(card, isReply:=False)
        End If
    End Sub

    ''' <summary>True when any inline comment/reply editor currently holds real (non-whitespace) text.</summary>
    Private Function EditorHasText() As Boolean
        ' The only TextBox placed directly inside a card is the inline editor, so this scan of
        ' card children detects any open draft.
        For Each c As Control In list.Controls
            For Each child As Control In c.Controls
                Dim tb = TryCast(child, TextBox)
                If tb IsNot Nothing AndAlso tb.Text.Trim().Length > 0 Then Return True
            Next
        Next
        Return False
    End Function

    Private Sub UpdateTitle(Optional shown As Integer = -1)
        ' The "shown of total" form is used only when a count is passed and differs from the
        ' total. For example, 3 visible out of 10 gives the "3 of 10" form, while 10 of 10 falls
        ' back to the plain count.
        If shown >= 0 AndAlso shown <> _items.Count Then
            lblTitle.Text = Tr("Comments ") & shown.ToString(System.Globalization.CultureInfo.InvariantCulture) & Tr(" of ") & _items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            lblTitle.Text = Tr("Comments ") & _items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Dim active = IsFilterActive()
        ' Bold blue text on the Filter button marks that at least one author, type or page filter
        ' is set. The search box is not counted.
        btnFilter.ForeColor = If(active, Color.FromArgb(0, 103, 192), Color.FromArgb(60, 60, 60))
        Dim oldFilterFont = btnFilter.Font
        ' A new font is created on every call, so the previous one is disposed to avoid leaking
        ' one per rebuild.
        btnFilter.Font = New Font(Font, If(active, FontStyle.Bold, FontStyle.Regular))
        ' Before the first assignment the label shows the panel's own font, which is kept.
        If oldFilterFont IsNot Font Then oldFilterFont.Dispose()
    End Sub

    Private Function IsFilterActive() As Boolean
        Return _filterAuthor IsNot Nothing OrElse _filterType IsNot Nothing OrElse _filterPage >= 0
    End Function

    ''' <summary>The type category used for filtering, e.g. "Highlighter" for "Highlighter: Yellow".</summary>
    Private Shared Function TypeGroup(item As CommentPanelItem) As String
        Dim t = If(item.TypeName, "")
        Dim i = t.IndexOf(":"c)
        ' Only a colon after the first character splits the name. "Highlighter: Yellow" gives
        ' "Highlighter", while ":x" stays whole as ":x", and Nothing gives "".
        If i > 0 Then t = t.Substring(0, i)
        Return t.Trim()
    End Function

    Private Function PassesFilters(item As CommentPanelItem) As Boolean
        ' A missing author is compared as "", which matches the "(unknown)" entry in the filter
        ' menu, whose value is "".
        If _filterAuthor IsNot Nothing AndAlso Not String.Equals(If(item.Author, ""), _filterAuthor, StringComparison.CurrentCultureIgnoreCase) Then Return False
        If _filterType IsNot Nothing AndAlso Not String.Equals(TypeGroup(item), _filterType, StringComparison.CurrentCultureIgnoreCase) Then Return False
        ' Page indexes are zero-based here, while the menu shows them one-based.
        If _filterPage >= 0 AndAlso item.PageIndex <> _filterPage Then Return False
        Return True
    End Function

    Private Sub ShowFilterMenu(sender As Object, e As EventArgs)
        Dim menu = New ContextMenuStrip()
        ' The clear entry is greyed out when no author, type or page filter is set.
        Dim clear = New ToolStripMenuItem(Tr("Show All Comments")) With {.Enabled = IsFilterActive()}
        AddHandler clear.Click,
            Sub()
                _filterAuthor = Nothing : _filterType = Nothing : _filterPage = -1
                RebuildList()
            End Sub
        menu.Items.Add(clear)
        menu.Items.Add(New ToolStripSeparator())

        ' One submenu per filter criterion; clicking the checked entry clears that criterion.
        Dim authorItem As New ToolStripMenuItem(Tr("Author"))
        ' Entries come from all items, not just the shown ones, and are de-duplicated and sorted
        ' case-insensitively. Author names that differ only by case therefore share one entry.
        For Each a In _items.Select(Function(i) If(i.Author, "")).Distinct(StringComparer.CurrentCultureIgnoreCase).OrderBy(Function(s) s, StringComparer.CurrentCultureIgnoreCase)
            Dim v = a
            Dim authorEntry As New ToolStripMenuItem(If(v = "", "(unknown)", v)) With {.Checked = _filterAuthor IsNot Nothing AndAlso String.Equals(_filterAuthor, v, StringComparison.CurrentCultureIgnoreCase)}
            AddHandler authorEntry.Click,
                Sub()
                    ' The Checked state read here is the one captured when the menu was built.
                    ' Clicking the checked entry clears the criterion, and clicking any other
                    ' entry switches to it.
                    _filterAuthor = If(authorEntry.Checked, Nothing, v)
                    RebuildList()
                End Sub
            authorItem.DropDownItems.Add(authorEntry)
        Next
        Dim typeItem As New ToolStripMenuItem(Tr("Type"))
        ' Type entries use the group before the colon, so "Highlighter: Yellow" and "Highlighter:
        ' Green" share a single "Highlighter" entry.
        For Each t In _items.Select(Function(i) TypeGroup(i)).Distinct(StringComparer.CurrentCultureIgnoreCase).OrderBy(Function(s) s, StringComparer.CurrentCultureIgnoreCase)
            Dim v = t
            Dim typeEntry As New ToolStripMenuItem(If(v = "", "(other)", v)) With {.Checked = _filterType IsNot Nothing AndAlso String.Equals(_filterType, v, StringComparison.CurrentCultureIgnoreCase)}
            AddHandler typeEntry.Click,
                Sub()
                    _filterType = If(typeEntry.Checked, Nothing, v)
                    RebuildList()
                End Sub
            typeItem.DropDownItems.Add(typeEntry)
        Next
        Dim pageItem As New ToolStripMenuItem(Tr("Page"))
        For Each p In _items.Select(Function(i) i.PageIndex).Distinct().OrderBy(Function(n) n)
            Dim v = p
            ' Labels are one-based: a PageIndex of 0 appears as "Page 1".
            Dim pageEntry As New ToolStripMenuItem(Tr("Page ") & (v + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)) With {.Checked = (_filterPage = v)}
            AddHandler pageEntry.Click,
                Sub()
                    ' As with author and type, clicking the page that is already checked resets
                    ' the value to -1, which means no page filter.
                    _filterPage = If(pageEntry.Checked, -1, v)
                    RebuildList()
                End Sub
            pageItem.DropDownItems.Add(pageEntry)
        Next
        menu.Items.Add(authorItem)
        menu.Items.Add(typeItem)
        menu.Items.Add(pageItem)
        AddHandler menu.Closed,
            Sub()
                ' Dispose once the command has run and the menu has released its mouse capture.
                BeginInvoke(New Action(Sub() menu.Dispose()))
            End Sub
        menu.Show(btnFilter, New Point(0, btnFilter.Height))
    End Sub

    Private Sub LayoutHeaderAndCards()
        Dim u = Unit
        ' The labels' current fonts are captured before replacement so they can be disposed after
        ' the new fonts are assigned.
        Dim oldFonts = {lblTitle.Font, btnClose.Font, btnMenu.Font}
        ' Header fonts are scaled from the panel font, so zooming the panel scales the header with
        ' it.
        lblTitle.Font = New Font(Font.FontFamily, Font.Size * 1.35F, FontStyle.Bold)
        btnClose.Font = New Font(Font.FontFamily, Font.Size * 1.2F)
        btnMenu.Font = New Font(Font.FontFamily, Font.Size * 1.4F, FontStyle.Bold)
        For Each f In oldFonts
            ' Before the first layout the labels show the panel's own font, which is kept.
            If f IsNot Font Then f.Dispose()
        Next
        lblTitle.Location = New Point(u * 3, u * 3)
        ' Buttons are placed right to left from the right edge, and each position depends on the
        ' width of the one placed before it.
        btnClose.Location = New Point(ClientSize.Width - btnClose.Width - u * 3, u * 3)
        btnMenu.Location = New Point(btnClose.Left - btnMenu.Width - u * 3, u * 2)
        ' The filter button is centred vertically against the title, since the two use different
        ' font sizes.
        btnFilter.Location = New Point(btnMenu.Left - btnFilter.Width - u * 3, u * 3 + (lblTitle.Height - btnFilter.Height) \ 2)
        txtFilter.Location = New Point(u * 3, lblTitle.Bottom + u * 2)
        ' For example, u=5 and a client width of 300 give a search box 270 wide, with a floor of
        ' 50 for very narrow panels.
        txtFilter.Width = Math.Max(50, ClientSize.Width - u * 6)
        ' The header grows to fit the search box, and the docked list takes whatever height
        ' remains.
        header.Height = txtFilter.Bottom + u * 2
        UpdateCardWidths()
    End Sub

    Private Function CardWidth() As Integer
        ' The scrollbar width is subtracted only while it is visible. For example, a list 300 wide
        ' with a 17-pixel scrollbar gives 281, and the result never drops below 120.
        Dim sbw = If(list.VerticalScroll.Visible, SystemInformation.VerticalScrollBarWidth, 0)
        Return Math.Max(120, list.ClientSize.Width - sbw - 2)
    End Function

    Private Sub UpdateCardWidths()
        Dim w = CardWidth()
        For Each c As Control In list.Controls
            ' Only cards whose width changed are relaid out, because LayoutCard re-wraps every
            ' label and recomputes the card height.
            If c.Width <> w Then
                c.Width = w
                LayoutCard(c)
            End If
        Next
    End Sub

    ''' <summary>Rebuild the card list from <see cref="_items"/> according to the filter text.</summary>
    Private Sub RebuildList()
        ' This first call updates the Filter button before the cards exist. The second call, after
        ' the loop, adds the visible count.
        UpdateTitle()
        ' AutoScrollPosition reads back as negative offsets but is set with positive ones, so the
        ' Y value is negated here.
        Dim savedScrollY = -list.AutoScrollPosition.Y
        list.SuspendLayout()
        Try
            For Each c In list.Controls.Cast(Of Control)().ToList()
                list.Controls.Remove(c)
                ' lblEmpty is only detached, not disposed, because it is reused across rebuilds.
                If c IsNot lblEmpty Then c.Dispose()
            Next

            Dim filter = txtFilter.Text.Trim()
            Dim count As Integer = 0
            For Each item In _items
                ' A card is added only if it matches the search text, when there is any, and also
                ' passes every author, type and page filter.
                If filter = "" OrElse Matches(item, filter) Then
                    If PassesFilters(item) Then
                        list.Controls.Add(CreateCard(item))
                        count += 1
                    End If
                End If
            Next
            If count = 0 Then
                ' The message distinguishes a document with no comments from one whose comments
                ' are all hidden by the search or a filter.
                lblEmpty.Text = If(_items.Count = 0, Tr("No comments in this document."), Tr("No comments match your search or filter."))
                lblEmpty.Size = New Size(CardWidth(), Font.Height * 3)
                lblEmpty.Margin = New Padding(0, Unit * 4, 0, 0)
                list.Controls.Add(lblEmpty)
            End If
        Finally
            list.ResumeLayout(True)
        End Try
        ' Only CommentCard controls are counted, so the empty-state label never counts as a shown
        ' comment.
        UpdateTitle(list.Controls.OfType(Of CommentCard)().Count())
        ' Adding cards can make the vertical scrollbar appear, which narrows CardWidth, so the
        ' widths are checked again after layout resumes.
        UpdateCardWidths()
        ' Restore the previous scroll position.
        Try
            list.AutoScrollPosition = New Point(0, savedScrollY)
        Catch
        End Try
    End Sub

    Private Shared Function Matches(item As CommentPanelItem, filter As String) As Boolean
        Dim cmp = StringComparison.CurrentCultureIgnoreCase
        ' Text of the item and of each reply must not be Nothing here, because IndexOf is called
        ' on them. A null Author or TypeName is searched as "".
        If item.Text.IndexOf(filter, cmp) >= 0 Then Return True
        ' Author and type name are matched as substrings in a case-insensitive way, so a search
        ' for "high" finds "Highlighter: Yellow".
        If If(item.Author, "").IndexOf(filter, cmp) >= 0 Then Return True
        If If(item.TypeName, "").IndexOf(filter, cmp) >= 0 Then Return True
        ' A comment also matches when any of its replies contains the search text in either its
        ' text or its author.
        For Each r In item.Replies
            If r.Text.IndexOf(filter, cmp) >= 0 OrElse If(r.Author, "").IndexOf(filter, cmp) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Draw a small icon for the annotation drawing kind inside rectangle r.</summary>
    Private Shared Sub DrawKindIcon(g As Graphics, kind As String, r As Rectangle)
        Dim b = r
        ' The drawing box is shrunk by a quarter of the size on each side. For example, a 30×30
        ' disc leaves a 16×16 box offset by 7, and the pen width becomes about 2.14 (30/14, with a
        ' floor of 1.5).
        b.Inflate(-r.Width \ 4, -r.Height \ 4)
        Using p As New Pen(Color.FromArgb(&H32, &H32, &H32), Math.Max(1.5F, r.Width / 14.0F))
            p.StartCap = LineCap.Round
            p.EndCap = LineCap.Round
            ' Kind is matched exactly and case-sensitively. Any unknown kind, including Nothing,
            ' falls through to the speech balloon.
            Select Case kind
                Case "rect"
                    g.DrawRectangle(p, b.X, b.Y + b.Height \ 6, b.Width, b.Height * 2 \ 3)
                Case "ellipse"
                    g.DrawEllipse(p, b.X, b.Y + b.Height \ 8, b.Width, b.Height * 3 \ 4)
                Case "line"
                    g.DrawLine(p, b.Left, b.Top + b.Height \ 2, b.Right, b.Top + b.Height \ 2)
                Case "stamp"
                    Dim sr = New Rectangle(b.X, b.Y + b.Height \ 4, b.Width, b.Height \ 2)
                    g.DrawRectangle(p, sr)
                    g.DrawLine(p, sr.Left + sr.Width \ 5, sr.Top + sr.Height \ 2, sr.Right - sr.Width \ 5, sr.Top + sr.Height \ 2)
                Case "underline", "strikeout"
                    Using f As New Font("Arial", Math.Max(6.0F, b.Height * 0.7F), FontStyle.Bold, GraphicsUnit.Pixel)
                        TextRenderer.DrawText(g, "T", f, b, Color.FromArgb(&H32, &H32, &H32), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                    End Using
                    If kind = "underline" Then
                        g.DrawLine(p, b.Left + b.Width \ 6, b.Bottom, b.Right - b.Width \ 6, b.Bottom)
                    Else
                        g.DrawLine(p, b.Left, b.Top + b.Height \ 2, b.Right, b.Top + b.Height \ 2)
                    End If
                Case "arrow"
                    ' The arrow is a diagonal shaft from bottom-left to top-right, with two short
                    ' strokes along the top edge and the right edge forming its head.
                    g.DrawLine(p, b.Left, b.Bottom, b.Right, b.Top)
                    g.DrawLine(p, b.Right, b.Top, b.Right - b.Width \ 3, b.Top)
                    g.DrawLine(p, b.Right, b.Top, b.Right, b.Top + b.Height \ 3)
                Case "pen", "highlighter"
                    ' A single S-shaped Bezier curve stands for both freehand kinds.
                    g.DrawBezier(p, New Point(b.Left, b.Bottom - b.Height \ 4), New Point(b.Left + b.Width \ 3, b.Top), New Point(b.Left + b.Width * 2 \ 3, b.Bottom), New Point(b.Right, b.Top + b.Height \ 4))
                Case "text"
                    Using f As New Font("Arial", Math.Max(6.0F, b.Height * 0.8F), FontStyle.Bold, GraphicsUnit.Pixel)
                        TextRenderer.DrawText(g, "T", f, b, Color.FromArgb(&H32, &H32, &H32), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                    End Using
                Case "image"
                    g.DrawRectangle(p, b)
                    g.DrawLine(p, b.Left, b.Bottom, b.Left + b.Width \ 2, b.Top + b.Height \ 2)
                    g.DrawLine(p, b.Left + b.Width \ 2, b.Top + b.Height \ 2, b.Right, b.Bottom)
                Case Else
                    ' Comment and everything else: a speech balloon.
                    Dim balloon = New Rectangle(b.X, b.Y, b.Width, b.Height * 3 \ 4)
                    g.DrawRectangle(p, balloon)
                    g.DrawLine(p, balloon.Left + balloon.Width \ 4, balloon.Bottom, balloon.Left + balloon.Width \ 4, b.Bottom)
                    g.DrawLine(p, balloon.Left + balloon.Width \ 4, b.Bottom, balloon.Left + balloon.Width \ 2, balloon.Bottom)
                    g.DrawLine(p, balloon.Left + balloon.Width \ 5, balloon.Top + balloon.Height \ 3, balloon.Right - balloon.Width \ 5, balloon.Top + balloon.Height \ 3)
                    g.DrawLine(p, balloon.Left + balloon.Width \ 5, balloon.Top + balloon.Height * 2 \ 3, balloon.Right - balloon.Width \ 3, balloon.Top + balloon.Height * 2 \ 3)
            End Select
        End Using
    End Sub

#Region "Card"

    Private Function CreateCard(item As CommentPanelItem) As Control
        ' Card width is fixed at creation, and later resizes go through UpdateCardWidths.
        Dim card As New CommentCard() With {.Item = item, .Owner = Me, .Width = CardWidth(), .Margin = Padding.Empty}
        ' These fonts are created for this card and shared by its labels. They are disposed when
        ' the card is disposed.
        Dim boldFont As New Font(Font, FontStyle.Bold)
        Dim smallFont As New Font(Font.FontFamily, Font.Size * 0.92F)
        Dim italicFont As New Font(Font, FontStyle.Italic)
        ' In Visual Basic, Nothing = "" is True, so a null author also shows the unknown label.
        Dim authorLabel As New Label() With {.AutoSize = True, .Font = boldFont, .Text = If(item.Author = "", Tr("(unknown)"), item.Author), .Tag = "author"}
        Dim dateLabel As New Label() With {.AutoSize = True, .Font = smallFont, .ForeColor = Color.FromArgb(110, 110, 110)}
        dateLabel.Text = FormatDate(item.Created) & Tr("   ·   Page ") & (item.PageIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
        dateLabel.Tag = "date"
        ' item.Text must not be Nothing, because Trim is called on it. An empty comment shows its
        ' TypeName in italics instead.
        Dim hasText = item.Text.Trim().Length > 0
        ' UseMnemonic False makes an ampersand in the comment text display literally rather than
        ' as an access-key marker.
        Dim textLabel As New Label() With {.AutoSize = True, .Font = If(hasText, Font, italicFont), .Text = If(hasText, item.Text, item.TypeName), .UseMnemonic = False, .Tag = "text"}
        card.Controls.Add(authorLabel)
        card.Controls.Add(dateLabel)
        card.Controls.Add(textLabel)

        For Each reply In item.Replies
            ' Trailing spaces on the reply head leave a gap before the reply date, which
            ' LayoutCard places directly at the head's right edge.
            Dim replyHead As New Label() With {.AutoSize = True, .Font = boldFont, .Text = If(reply.Author = "", Tr("(unknown)"), reply.Author) & "   ", .Tag = "replyhead"}
            Dim replyDate As New Label() With {.AutoSize = True, .Font = smallFont, .ForeColor = Color.FromArgb(110, 110, 110), .Text = FormatDate(reply.Created), .Tag = "replydate"}
            Dim replyText As New Label() With {.AutoSize = True, .Text = reply.Text, .UseMnemonic = False, .Tag = "replytext"}
            ' Reply deletion is offered only on items that accept replies. The menu is attached to
            ' both the reply head and the reply text.
            If item.CanReply Then
                Dim replyMenu As New ContextMenuStrip()
                ' The handler captures this iteration's reply, so the event identifies the exact
                ' reply to delete.
                replyMenu.Items.Add(Tr("Delete Reply"), Nothing,
                    Sub()
                        If MessageBox.Show(FindForm(), Tr("Delete this reply?"), Tr("Comments"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            RaiseEvent ReplyDeleted(item, reply)
                        End If
                    End Sub)
                replyText.ContextMenuStrip = replyMenu
                replyHead.ContextMenuStrip = replyMenu
                ' Each reply menu is owned by no control, so it is disposed when the card is
                ' disposed.
                AddHandler card.Disposed, Sub() replyMenu.Dispose()
            End If
            card.Controls.Add(replyHead)
            card.Controls.Add(replyDate)
            card.Controls.Add(replyText)
        Next

        If item.CanReply Then
            Dim replyLink As New Label() With {.AutoSize = True, .Font = boldFont, .ForeColor = Color.FromArgb(60, 60, 60), .Text = Tr("Reply"), .Cursor = Cursors.Hand, .Tag = "reply"}
            ' The reply link opens an empty reply editor. It is excluded from the click-to-select
            ' wiring below.
            AddHandler replyLink.Click, Sub() OpenEditor(card, True)
            card.Controls.Add(replyLink)
        End If

        Dim cardMenu As New ContextMenuStrip()
        If item.CanEditText Then
            cardMenu.Items.Add(Tr("Edit Comment Text"), Nothing, Sub() OpenEditor(card, False))
        End If
        If item.CanReply Then
            cardMenu.Items.Add(Tr("Reply"), Nothing, Sub() OpenEditor(card, True))
        End If
        ' The Go to Page entry raises ItemClicked without setting ActiveKey, unlike a click on the
        ' card.
        cardMenu.Items.Add(Tr("Go to Page ") & (item.PageIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture), Nothing, Sub() RaiseEvent ItemClicked(item))
        card.ContextMenuStrip = cardMenu
        AddHandler card.Disposed,
            Sub()
                ' The fonts and the card menu are not owned by any control, so they go with the card.
                boldFont.Dispose()
                smallFont.Dispose()
                italicFont.Dispose()
                cardMenu.Dispose()
            End Sub

        For Each c As Control In card.Controls
            Dim tag = TryCast(c.Tag, String)
            ' Every child except the reply link forwards clicks to card selection. A child without
            ' its own menu gets the card menu, while reply labels keep their delete menu.
            If tag <> "reply" Then
                AddHandler c.Click, Sub() OnCardClicked(card)
                If c.ContextMenuStrip Is Nothing Then c.ContextMenuStrip = cardMenu
            End If
            ' Double-clicking the comment text is a shortcut for Edit Comment Text, offered only
            ' when the item allows text edits.
            If tag = "text" AndAlso item.CanEditText Then
                AddHandler c.DoubleClick, Sub() OpenEditor(card, False)
            End If
        Next
        AddHandler card.Click, Sub() OnCardClicked(card)
        LayoutCard(card)
        Return card
    End Function

    Private Sub OnCardClicked(card As CommentCard)
        ActiveKey = card.Item.Key
        RaiseEvent ItemClicked(card.Item)
    End Sub

    Private Sub LayoutCard(c As Control)
        Dim card = TryCast(c, CommentCard)
        If card Is Nothing Then Return
        Dim u = Unit
        ' These numbers must match OnPaint, where the disc is drawn at (u*3, u*2) with size disc.
        ' For example, Font.Height 15 gives u=5, disc=30 and indent=60, and a card 281 wide then
        ' gives bodyW=206.
        Dim disc = Font.Height * 2
        Dim indent = u * 3 + disc + u * 3
        Dim bodyW = Math.Max(60, card.Width - indent - u * 3)
        Dim y = u * 2
        ' Despite its name, this holds the most recent reply head, so the following reply date can
        ' be aligned to its right.
        Dim pageLabel As Control = Nothing

        ' Children are placed in collection order, and y advances downward after each one. The
        ' order of card.Controls therefore decides the vertical order, which is why OpenEditor
        ' sets child indexes.
        For Each child As Control In card.Controls
            Select Case TryCast(child.Tag, String)
                Case "author"
                    ' MaximumSize with height 0 limits only the width, so auto-sized labels wrap
                    ' to the body width and grow taller.
                    child.MaximumSize = New Size(bodyW, 0)
                    child.Location = New Point(indent, y)
                    y = child.Bottom
                Case "date"
                    child.MaximumSize = New Size(bodyW, 0)
                    child.Location = New Point(indent, y)
                    y = child.Bottom + u * 2
                Case "text"
                    child.MaximumSize = New Size(bodyW, 0)
                    child.Location = New Point(indent, y)
                    y = child.Bottom + u * 2
                Case "replyhead"
                    child.Location = New Point(indent + u * 3, y)
                    pageLabel = child
                Case "replydate"
                    If pageLabel IsNot Nothing Then
                        ' The date is centred vertically on the head row, and y moves to the
                        ' bottom of the head so the reply text starts below both.
                        child.Location = New Point(pageLabel.Right, pageLabel.Top + (pageLabel.Height - child.Height) \ 2)
                        y = pageLabel.Bottom
                    End If
                Case "replytext"
                    child.MaximumSize = New Size(Math.Max(40, bodyW - u * 3), 0)
                    child.Location = New Point(indent + u * 3, y)
                    y = child.Bottom + u * 2
                Case "editor"
                    child.Width = bodyW
                    child.Location = New Point(indent, y)
                    y = child.Bottom + u
                Case "editorbuttons"
                    child.Location = New Point(indent + bodyW - child.Width, y)
                    y = child.Bottom + u * 2
                ' Tags not listed here, such as "replyhidden", are skipped, so hidden controls
                ' take up no space.
                Case "reply"
                    child.Location = New Point(indent, y)
                    y = child.Bottom + u * 2
            End Select
        Next

        ' The card is never shorter than the disc plus margins. With u=5 and disc=30, the minimum
        ' is 50.
        card.Height = Math.Max(y + u, u * 4 + disc)
        card.Invalidate()
    End Sub

    Private Sub OpenEditor(card As CommentCard, isReply As Boolean)
        ' CloseEditors queues a rebuild here. The reopen call is queued after it, so it runs on
        ' the freshly built card, which is found again by key. If the rebuilt list no longer shows
        ' that key, nothing opens.
        If _editorKey <> "" Then
            ' The open editor goes away with the queued rebuild, so the new one opens after it.
            Dim key = card.Item.Key
            CloseEditors()
            BeginInvoke(New Action(Sub()
                                       Dim fresh = FindCard(key)
                                       If fresh IsNot Nothing Then OpenEditor(fresh, isReply)
                                   End Sub))
            Return
        End If
        ' No editor is open on this path, so this call only resets state and does not rebuild.
        CloseEditors()
        Dim u = Unit
        Dim tb As New TextBox() With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical, .Height = Font.Height * 4}
        tb.BorderStyle = BorderStyle.FixedSingle
        tb.Tag = "editor"
        ' Put the existing text in a comment editor (a reply editor always starts empty).
        If Not isReply Then tb.Text = card.Item.Text

        Dim buttons As New FlowLayoutPanel() With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Margin = Padding.Empty}
        buttons.Tag = "editorbuttons"
        Dim postBtn As New Button() With {.Text = If(isReply, Tr("Post"), Tr("Save")), .AutoSize = True, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(0, 103, 192), .ForeColor = Color.White, .Margin = New Padding(u, 0, 0, 0)}
        postBtn.FlatAppearance.BorderSize = 0
        Dim cancelBtn As New Button() With {.Text = Tr("Cancel"), .AutoSize = True, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .Margin = New Padding(u, 0, 0, 0)}
        cancelBtn.FlatAppearance.BorderColor = Color.FromArgb(&HB4, &HB4, &HB4)
        buttons.Controls.Add(postBtn)
        buttons.Controls.Add(cancelBtn)

        Dim capturedItem = card.Item
        Dim commit = Sub()
                         ' Text is read before CloseEditors runs. Because _editorKey is already
                         ' cleared when the event fires, an owner that calls SetItems from the
                         ' handler rebuilds at once instead of deferring.
                         Dim text = tb.Text.Trim()
                         CloseEditors()
                         If isReply Then
                             If text.Length > 0 Then RaiseEvent ReplyPosted(capturedItem, text)
                         Else
                             RaiseEvent CommentTextEdited(capturedItem, text)
                         End If
                     End Sub
        AddHandler postBtn.Click, Sub() commit()
        AddHandler cancelBtn.Click, Sub() CloseEditors(True)
        AddHandler tb.KeyDown, Sub(sender, e)
                                   ' Ctrl+Enter commits and Escape cancels. SuppressKeyPress stops
                                   ' the key from also inserting a newline in the multiline box.
                                   If e.KeyCode = Keys.Enter AndAlso e.Control Then
                                       e.SuppressKeyPress = True
                                       commit()
                                   ElseIf e.KeyCode = Keys.Escape Then
                                       e.SuppressKeyPress = True
                                       CloseEditors(True)
                                   End If
                               End Sub

        ' Insert the editor before the Reply link (or at the end), the button bar right after it.
        Dim replyIndex As Integer = card.Controls.Count
        For i As Integer = 0 To card.Controls.Count - 1
            If TryCast(card.Controls(i).Tag, String) = "reply" Then replyIndex = i : Exit For
        Next
        card.Controls.Add(tb)
        ' Putting the editor at the reply link's index, and the buttons just after it, makes
        ' LayoutCard place both above the link.
        card.Controls.SetChildIndex(tb, replyIndex)
        card.Controls.Add(buttons)
        card.Controls.SetChildIndex(buttons, replyIndex + 1)

        For Each c As Control In card.Controls
            If TryCast(c.Tag, String) = "reply" Then
                c.Visible = False
                ' Retagging the link takes it out of LayoutCard's cases, so it leaves no gap, and
                ' later searches for "reply" no longer find it.
                c.Tag = "replyhidden"
            End If
        Next
        ' The key and kind are recorded only after the controls are in place. EditorHasText and
        ' SetItems use this key to protect the draft.
        _editorKey = capturedItem.Key
        _editorIsReply = isReply
        LayoutCard(card)
        tb.Focus()
        tb.SelectionStart = tb.TextLength
        ' The scroll target is the button bar, the lowest part of the editor, so both the text box
        ' and the buttons come into view.
        list.ScrollControlIntoView(buttons)
    End Sub

    Private Sub CloseEditors(Optional relayout As Boolean = False)
        ' When no editor is open, this only resets the key and does not rebuild. A rebuild is what
        ' removes the editor controls and brings back the Reply link.
        Dim hadEditor = _editorKey <> ""
        _editorKey = ""
        If hadEditor Then
            If relayout Then
                RebuildList()
            Else
                ' Rebuilding destroys controls; do it after the current event finishes.
                BeginInvoke(New Action(AddressOf RebuildList))
            End If
        End If
    End Sub

    Private Sub ShowHeaderMenu(sender As Object, e As EventArgs)
        Dim menu = New ContextMenuStrip()
        menu.Items.Add(Tr("Set Author Name..."), Nothing, Sub() RaiseEvent SetAuthorRequested())
        AddHandler menu.Closed,
            Sub()
                ' Dispose once the command has run and the menu has released its mouse capture.
                BeginInvoke(New Action(Sub() menu.Dispose()))
            End Sub
        menu.Show(btnMenu, New Point(0, btnMenu.Height))
    End Sub

    Public Shared Function FormatDate(value As Date) As String
        ' Date.MinValue is treated as no date and gives an empty string, which leaves a card's
        ' date label showing only the page part.
        If value = Date.MinValue Then Return ""
        Dim culture = System.Globalization.CultureInfo.CurrentCulture
        ' Dates from today show only a day prefix and a short time. Dates from the current year
        ' show day, abbreviated month and time. Older dates show day, month and year without a
        ' time, all in the current culture.
        If value.Date = Date.Today Then Return Pick("Today ", "Vandaag ") & value.ToString("t", culture)
        If value.Year = Date.Today.Year Then Return value.ToString("d MMM", culture) & " " & value.ToString("t", culture)
        Return value.ToString("d MMM yyyy", culture)
    End Function

#End Region

    ''' <summary>One card in the comments list, painted with a selection band and a kind disc.</summary>
    Private NotInheritable Class CommentCard
        Inherits Panel

        ''' <summary>
        ''' Set by CreateCard right after construction. OnPaint reads both fields and needs them to
        ''' be non-null.
        ''' </summary>
        Public Item As CommentPanelItem
        Public Owner As CommentsPanel

        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
            Cursor = Cursors.Hand
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' As a nested class, the card reads the owner's private spacing, font and active key
            ' directly, so its painting follows zoom and selection changes.
            Dim u = Owner.Unit
            Dim disc = Owner.Font.Height * 2

            ' Selection: a solid accent strip and a light tint for the active item.
            If Owner._activeKey <> "" AndAlso Owner._activeKey = Item.Key Then
                Using b As New SolidBrush(Color.FromArgb(&H0, &H67, &HC0))
                    ' The accent strip is at least 3 pixels wide, or half a unit when that is
                    ' wider. The tint starts right after the strip.
                    g.FillRectangle(b, 0, 0, Math.Max(3, u \ 2), Height)
                End Using
                Using b As New SolidBrush(Color.FromArgb(&HF2, &HF7, &HFD))
                    g.FillRectangle(b, Math.Max(3, u \ 2), 0, Width, Height)
                End Using
            End If

            ' The grey disc sits where LayoutCard leaves room: u*3 from the left and u*2 from the
            ' top.
            Dim iconRect = New Rectangle(u * 3, u * 2, disc, disc)
            Using b As New SolidBrush(Color.FromArgb(&HB4, &HB4, &HB4))
                g.FillEllipse(b, iconRect)
            End Using
            DrawKindIcon(g, Item.Kind, iconRect)

            Using p As New Pen(Color.FromArgb(&HE8, &HE8, &HE8))
                ' A one-pixel separator along the bottom edge is inset by u*3 on both sides.
                g.DrawLine(p, u * 3, Height - 1, Width - u * 3, Height - 1)
            End Using
        End Sub
    End Class

End Class
