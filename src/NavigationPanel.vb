' Hosts a side panel with two tabs: a checkbox tree that switches document layers on and off, and
' an editable tree of bookmarks. The host pushes data in with SetLayers and SetBookmarks. The
' panel then changes those same LayerItem and BookmarkItem objects in place and reports back
' through LayersChanged and BookmarksEdited, while BookmarkActivated and CloseRequested ask the
' host to act. After every bulk or structural change the affected tree is cleared and rebuilt from
' the model. The scroll position is carried over as a preorder node index, and the selection as an
' index path or an object reference. The CanEditBookmarks and CreateBookmarkAtView callbacks let
' the host veto edits and supply the destination of the current view.
Imports System.ComponentModel

''' <summary>
''' Het navigatiepaneel: een dockbaar paneel aan de zijkant van het venster met de
''' tabbladen "Lagen" en "Bladwijzers". Nooit modaal - de gebruiker kan erin werken
''' terwijl hij het document blijft bekijken.
''' </summary>
Public Class NavigationPanel

    ''' <summary>
    ''' Raised only by the close button in the header; the panel does not hide itself.
    ''' </summary>
    Public Event CloseRequested()
    ''' <summary>
    ''' Carries a fresh key-to-visible map built by GetLayerStates after every user change to a
    ''' checkbox or to Show All / Hide All.
    ''' </summary>
    Public Event LayersChanged(states As Dictionary(Of Integer, Boolean))
    ''' <summary>
    ''' Raised by a left click outside the plus/minus sign, by Enter, and by the Go to Bookmark menu
    ''' item.
    ''' </summary>
    Public Event BookmarkActivated(item As BookmarkItem)
    ''' <summary>
    ''' Always carries the whole top-level bookmark list, which is the same list object that was
    ''' passed to SetBookmarks, after any title, structure or destination change.
    ''' </summary>
    Public Event BookmarksEdited(items As List(Of BookmarkItem))

    ''' <summary>Of bladwijzers op dit moment gewijzigd mogen worden.</summary>
    Public Property CanEditBookmarks As Func(Of Boolean) = Nothing

    ''' <summary>Levert een bladwijzer die de huidige weergave beschrijft.</summary>
    Public Property CreateBookmarkAtView As Func(Of BookmarkItem) = Nothing

    ''' <summary>
    ''' Holds the caller's list itself rather than a copy, so visibility changes made here are
    ''' visible to the caller.
    ''' </summary>
    Private _layers As New List(Of LayerItem)
    ''' <summary>
    ''' Also the caller's own list; every edit (insert, delete, move, indent) mutates it and its
    ''' items' Children lists directly.
    ''' </summary>
    Private _bookmarks As New List(Of BookmarkItem)
    ''' <summary>
    ''' Guards LayerTree_AfterCheck against re-entry, because setting TreeNode.Checked from code
    ''' raises AfterCheck again.
    ''' </summary>
    Private _updatingChecks As Boolean
    ''' <summary>
    ''' Index path of a freshly added bookmark that should enter rename mode once the host has
    ''' answered BookmarksEdited with SetBookmarks; it is consumed by the next SetBookmarks call.
    ''' </summary>
    Private _pendingRenamePath As List(Of Integer) = Nothing
    ''' <summary>
    ''' Set while AddBookmarkNodes expands nodes to restore IsOpen, so that SetOpenState does not
    ''' treat the restored state as a user action.
    ''' </summary>
    Private _settingOpenState As Boolean

    Public Sub New()
        Me.BackColor = Color.White

        ' Balk bovenin met rechtsboven een sluitknop.
        header.Dock = DockStyle.Top
        header.BackColor = Color.White
        btnClose.Text = "✕"
        btnClose.AutoSize = True
        btnClose.Cursor = Cursors.Hand
        ' The header only raises CloseRequested; closing the panel is left to the subscriber.
        AddHandler btnClose.Click, Sub() RaiseEvent CloseRequested()
        header.Controls.Add(btnClose)

        ' ── Lagen-tabblad ──────────────────────────────────────────────
        tabLayers.Text = Localization.Pick("Layers", "Lagen")
        tabLayers.BackColor = Color.White
        layerTools.GripStyle = ToolStripGripStyle.Hidden
        layerTools.RenderMode = ToolStripRenderMode.System
        layerTools.BackColor = Color.White
        ' Show All and Hide All go through SetAllLayers, which changes every node and raises
        ' LayersChanged exactly once.
        layerTools.Items.Add(New ToolStripButton(Localization.Pick("Show All", "Alles aan"), Nothing, Sub() SetAllLayers(True)))
        layerTools.Items.Add(New ToolStripButton(Localization.Pick("Hide All", "Alles uit"), Nothing, Sub() SetAllLayers(False)))
        layerTree.Dock = DockStyle.Fill
        layerTree.CheckBoxes = True
        layerTree.BorderStyle = BorderStyle.None
        layerTree.HideSelection = False
        layerTree.ShowLines = True
        ' Only AfterCheck is handled on the layer tree, so a click on a node's text selects it
        ' without changing any visibility.
        AddHandler layerTree.AfterCheck, AddressOf LayerTree_AfterCheck
        lblNoLayers.Dock = DockStyle.Fill
        lblNoLayers.TextAlign = ContentAlignment.TopCenter
        lblNoLayers.ForeColor = Color.FromArgb(&H78, &H78, &H78)
        lblNoLayers.Padding = New Padding(8, 16, 8, 8)
        lblNoLayers.Text = Localization.Pick("This document has no layers.", "Dit document heeft geen lagen.")
        tabLayers.Controls.Add(layerTree)
        tabLayers.Controls.Add(lblNoLayers)
        ' De werkbalk wordt het laatst in de besturingenverzameling toegevoegd zodat
        ' ze boven de boom gedockt wordt.
        tabLayers.Controls.Add(layerTools)

        ' ── Bladwijzers-tabblad ────────────────────────────────────────
        tabBookmarks.Text = Localization.Pick("Bookmarks", "Bladwijzers")
        tabBookmarks.BackColor = Color.White
        bookmarkTools.GripStyle = ToolStripGripStyle.Hidden
        bookmarkTools.RenderMode = ToolStripRenderMode.System
        bookmarkTools.BackColor = Color.White
        ' Inserts the new bookmark as a sibling right after the selection, or at the end of the
        ' top level when nothing is selected.
        bookmarkTools.Items.Add(CreateToolButton("+", Localization.Pick("New bookmark at the current view (Ctrl+B)", "Nieuwe bladwijzer op de huidige weergave (Ctrl+B)"), Sub() AddBookmark(False)))
        bookmarkTools.Items.Add(CreateToolButton("✕", Localization.Pick("Delete bookmark", "Bladwijzer verwijderen"), Sub() DeleteSelected()))
        bookmarkTools.Items.Add(New ToolStripSeparator)
        bookmarkTools.Items.Add(CreateToolButton("▲", Localization.Pick("Move up", "Omhoog"), Sub() MoveSelected(-1)))
        bookmarkTools.Items.Add(CreateToolButton("▼", Localization.Pick("Move down", "Omlaag"), Sub() MoveSelected(1)))
        bookmarkTools.Items.Add(CreateToolButton("◀", Localization.Pick("Move out (one level up)", "Een niveau hoger"), Sub() OutdentSelected()))
        bookmarkTools.Items.Add(CreateToolButton("▶", Localization.Pick("Move in (under the bookmark above)", "Onder de bladwijzer erboven"), Sub() IndentSelected()))
        bookmarkTree.Dock = DockStyle.Fill
        bookmarkTree.BorderStyle = BorderStyle.None
        bookmarkTree.HideSelection = False
        bookmarkTree.LabelEdit = True
        bookmarkTree.ShowLines = True
        bookmarkTree.FullRowSelect = True
        bookmarkTree.ContextMenuStrip = bookmarkMenu
        ' NodeMouseClick is used instead of AfterSelect, so that merely moving the selection with
        ' the arrow keys never navigates.
        AddHandler bookmarkTree.NodeMouseClick, AddressOf BookmarkTree_NodeMouseClick
        AddHandler bookmarkTree.KeyDown, AddressOf BookmarkTree_KeyDown
        AddHandler bookmarkTree.BeforeLabelEdit, AddressOf BookmarkTree_BeforeLabelEdit
        AddHandler bookmarkTree.AfterLabelEdit, AddressOf BookmarkTree_AfterLabelEdit
        ' Expanding and collapsing by the user is written back into the item's IsOpen, so the next
        ' rebuild reproduces it.
        AddHandler bookmarkTree.AfterExpand, Sub(s As Object, e As TreeViewEventArgs) SetOpenState(e.Node, True)
        AddHandler bookmarkTree.AfterCollapse, Sub(s As Object, e As TreeViewEventArgs) SetOpenState(e.Node, False)
        lblNoBookmarks.Dock = DockStyle.Fill
        lblNoBookmarks.TextAlign = ContentAlignment.TopCenter
        lblNoBookmarks.ForeColor = Color.FromArgb(&H78, &H78, &H78)
        lblNoBookmarks.Padding = New Padding(8, 16, 8, 8)
        lblNoBookmarks.Text = Localization.Pick("This document has no bookmarks." & Environment.NewLine & Environment.NewLine & "Click + to add a bookmark for the current view.",
                                                "Dit document heeft geen bladwijzers." & Environment.NewLine & Environment.NewLine & "Klik op + om een bladwijzer voor de huidige weergave te maken.")
        tabBookmarks.Controls.Add(bookmarkTree)
        tabBookmarks.Controls.Add(lblNoBookmarks)
        tabBookmarks.Controls.Add(bookmarkTools)

        ' The context menu is built once; its Opening handler re-evaluates which items are enabled
        ' each time it is shown.
        BuildBookmarkMenu()

        tabs.Dock = DockStyle.Fill
        tabs.TabPages.Add(tabLayers)
        tabs.TabPages.Add(tabBookmarks)
        ' Fires for every tab switch, including those made from code through ShowBookmarksTab and
        ' AddBookmark.
        AddHandler tabs.SelectedIndexChanged, Sub() RaiseEvent TabChanged()

        Me.Controls.Add(tabs)
        Me.Controls.Add(header) ' bovenaan gedockt, zodat de tabbladbalk eronder komt

        ' The close button is positioned from the panel's width, so it has to be placed again on
        ' every resize.
        AddHandler Me.Resize, Sub() LayoutHeader()
        ' Both lists start empty, so this initially shows the two placeholder labels instead of
        ' the trees.
        UpdateEmptyLabels()
    End Sub

    ''' <summary>
    ''' Text-only toolbar button whose tooltip carries the full description; the click simply runs
    ''' the given action.
    ''' </summary>
    Private Function CreateToolButton(text As String, tip As String, action As Action) As ToolStripButton
        Dim button As New ToolStripButton(text)
        button.ToolTipText = tip
        button.DisplayStyle = ToolStripItemDisplayStyle.Text
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' The header height and button margin depend on the font height, so a font change requires a
    ''' new layout.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        LayoutHeader()
    End Sub

    Private Sub LayoutHeader()
        ' Margin is a third of the font height with a floor of 4 pixels, for example a height of
        ' 15 gives 5 and a height of 9 gives 4.
        Dim margin As Integer = Math.Max(4, Me.Font.Height \ 3)
        header.Height = btnClose.PreferredHeight + margin
        ' Right-aligns the close button with the margin as right gap and half the margin as top
        ' gap; for example a width of 200, button width 20 and margin 5 put it at (175, 2).
        btnClose.Location = New Point(header.ClientSize.Width - btnClose.PreferredWidth - margin, margin \ 2)
    End Sub

    ''' <summary>Het geopende tabblad (True = Bladwijzers).</summary>
    Public Property ShowBookmarksTab As Boolean
        Get
            ' Any tab other than Bookmarks, which can only be Layers, reads as False.
            Return tabs.SelectedTab Is tabBookmarks
        End Get
        Set(value As Boolean)
            tabs.SelectedTab = If(value, tabBookmarks, tabLayers)
        End Set
    End Property

    Public Event TabChanged()

    Private Sub UpdateEmptyLabels()
        ' With no items the tree is swapped for its placeholder label, and the layer toolbar is
        ' disabled since Show/Hide All would have nothing to act on.
        lblNoLayers.Visible = _layers.Count = 0
        layerTree.Visible = _layers.Count > 0
        layerTools.Enabled = _layers.Count > 0
        lblNoBookmarks.Visible = _bookmarks.Count = 0
        ' The bookmark toolbar stays enabled even when the list is empty, so the + button can
        ' create the first bookmark.
        bookmarkTree.Visible = _bookmarks.Count > 0
    End Sub

    ' ── Lagen ───────────────────────────────────────────────────────────

    ''' <summary>Toont de lagen van het document.</summary>
    Public Sub SetLayers(layers As List(Of LayerItem))
        ' A Nothing argument is treated as an empty list, which shows the "no layers" label.
        _layers = If(layers, New List(Of LayerItem))
        Dim topIndex As Integer = 0
        ' Remembers the first visible row as a preorder index over all nodes, so the rebuilt tree
        ' can be scrolled back to the same place.
        If layerTree.TopNode IsNot Nothing Then topIndex = GetFlatIndex(layerTree, layerTree.TopNode)

        ' The flag is raised before rebuilding so any AfterCheck raised while nodes get their
        ' initial Checked value is ignored and no LayersChanged fires.
        _updatingChecks = True
        layerTree.BeginUpdate()
        Try
            WalkNodes(layerTree.Nodes, Function(n As TreeNode)
                                           ' Only label nodes own their font; a plain node's NodeFont can be the tree's own.
                                           If DirectCast(n.Tag, LayerItem).IsLabel Then n.NodeFont.Dispose()
                                           Return True
                                       End Function)
            ' Clearing and re-adding means the node objects never survive a SetLayers call; only
            ' the LayerItem in Tag links a node to the model.
            layerTree.Nodes.Clear()
            AddLayerNodes(layerTree.Nodes, _layers)
            ' Everything is expanded before the old top index is looked up, so the row count
            ' matches a fully expanded tree.
            layerTree.ExpandAll()
            Dim topNode As TreeNode = GetNodeAtFlatIndex(layerTree, topIndex)
            If topNode IsNot Nothing Then layerTree.TopNode = topNode
        Finally
            layerTree.EndUpdate()
            ' Reset in Finally so that a failure while building nodes cannot leave checkbox
            ' handling permanently switched off.
            _updatingChecks = False
        End Try
        UpdateEmptyLabels()
    End Sub

    ''' <summary>
    ''' Recursively mirrors the LayerItem hierarchy; each node keeps its item in Tag, and a name
    ''' that is empty or only whitespace is shown as a localized placeholder.
    ''' </summary>
    Private Sub AddLayerNodes(nodes As TreeNodeCollection, items As List(Of LayerItem))
        For Each item As LayerItem In items
            Dim node As New TreeNode(If(String.IsNullOrWhiteSpace(item.Name),
                                        Localization.Pick("(no name)", "(geen naam)"), item.Name)) With {.Tag = item}
            If item.IsLabel Then
                ' The bold font is created per label node and is therefore disposed again at the
                ' start of the next SetLayers.
                node.NodeFont = New Font(Me.Font, FontStyle.Bold)
                ' A label has no visibility of its own; its checkbox shows whether every layer
                ' beneath it is visible.
                node.Checked = AllChildrenVisible(item)
            Else
                node.Checked = item.Visible
            End If
            nodes.Add(node)
            AddLayerNodes(node.Nodes, item.Children)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through nested labels and returns False at the first hidden layer found; a label
    ''' with no children, or only empty sub-labels, counts as all visible.
    ''' </summary>
    Private Function AllChildrenVisible(item As LayerItem) As Boolean
        For Each child As LayerItem In item.Children
            If child.IsLabel Then
                If Not AllChildrenVisible(child) Then Return False
            ElseIf Not child.Visible Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub LayerTree_AfterCheck(sender As Object, e As TreeViewEventArgs)
        ' Ignores the AfterCheck events caused by the check changes made below and in SetLayers.
        If _updatingChecks Then Return
        Dim item As LayerItem = TryCast(e.Node.Tag, LayerItem)
        If item Is Nothing Then Return
        _updatingChecks = True
        Try
            If item.IsLabel Then
                ' Een label is een groep: de lagen eronder worden allemaal verborgen of getoond.
                SetNodeTreeChecked(e.Node, e.Node.Checked)
            Else
                item.Visible = e.Node.Checked
            End If
            ' Walks up through all ancestors, because changing one layer can flip each enclosing
            ' label between all-visible and not all-visible.
            Dim parent As TreeNode = e.Node.Parent
            While parent IsNot Nothing
                Dim parentItem As LayerItem = TryCast(parent.Tag, LayerItem)
                If parentItem IsNot Nothing AndAlso parentItem.IsLabel Then parent.Checked = AllChildrenVisible(parentItem)
                parent = parent.Parent
            End While
        Finally
            _updatingChecks = False
        End Try
        ' Raised after the flag is cleared and only once per user click, however many nodes the
        ' cascade touched.
        RaiseEvent LayersChanged(GetLayerStates())
    End Sub

    ''' <summary>
    ''' Sets Checked on each descendant node and Visible on each non-label descendant item, depth
    ''' first; the node passed in is not changed itself.
    ''' </summary>
    Private Sub SetNodeTreeChecked(node As TreeNode, value As Boolean)
        For Each child As TreeNode In node.Nodes
            child.Checked = value
            Dim item As LayerItem = TryCast(child.Tag, LayerItem)
            If item IsNot Nothing AndAlso Not item.IsLabel Then item.Visible = value
            SetNodeTreeChecked(child, value)
        Next
    End Sub

    ''' <summary>
    ''' Handles each top-level node here and leaves its descendants to SetNodeTreeChecked, so labels
    ''' end up with the same checkbox state as their layers.
    ''' </summary>
    Private Sub SetAllLayers(value As Boolean)
        _updatingChecks = True
        Try
            For Each node As TreeNode In layerTree.Nodes
                node.Checked = value
                Dim item As LayerItem = TryCast(node.Tag, LayerItem)
                If item IsNot Nothing AndAlso Not item.IsLabel Then item.Visible = value
                SetNodeTreeChecked(node, value)
            Next
        Finally
            _updatingChecks = False
        End Try
        RaiseEvent LayersChanged(GetLayerStates())
    End Sub

    ''' <summary>Levert de zichtbaarheid van alle lagen zoals de boom die toont.</summary>
    Public Function GetLayerStates() As Dictionary(Of Integer, Boolean)
        ' Only non-label layers appear in the result; labels are groups and have no key entry.
        Dim result As New Dictionary(Of Integer, Boolean)
        CollectLayerStates(_layers, result)
        Return result
    End Function

    Private Shared Sub CollectLayerStates(items As List(Of LayerItem), result As Dictionary(Of Integer, Boolean))
        For Each item As LayerItem In items
            ' Uses the indexer rather than Add, so a key that occurs twice takes the value of the
            ' last item visited instead of throwing.
            If Not item.IsLabel Then result(item.Key) = item.Visible
            CollectLayerStates(item.Children, result)
        Next
    End Sub

    ' ── Boomhulpen ──────────────────────────────────────────────────────

    Private Shared Function GetFlatIndex(tree As TreeView, target As TreeNode) As Integer
        ' Counts nodes in preorder, including children of collapsed nodes: for roots A (children
        ' A1, A2) and B, the indices are A=0, A1=1, A2=2, B=3.
        Dim counter As Integer = 0
        Dim found As Integer = -1
        WalkNodes(tree.Nodes, Function(n As TreeNode)
                                  If n Is target Then
                                      found = counter
                                      Return False
                                  End If
                                  counter += 1
                                  Return True
                              End Function)
        ' A node that is not found yields 0, meaning the top of the tree.
        Return Math.Max(0, found)
    End Function

    Private Shared Function GetNodeAtFlatIndex(tree As TreeView, wanted As Integer) As TreeNode
        Dim counter As Integer = 0
        Dim result As TreeNode = Nothing
        ' Uses the same preorder numbering as GetFlatIndex; an index beyond the last node returns
        ' Nothing, which callers treat as leaving the scroll position alone.
        WalkNodes(tree.Nodes, Function(n As TreeNode)
                                  If counter = wanted Then
                                      result = n
                                      Return False
                                  End If
                                  counter += 1
                                  Return True
                              End Function)
        Return result
    End Function

    ''' <summary>
    ''' Depth-first preorder walk; the visitor returns False to stop, and that False is passed back
    ''' up through every level so the whole walk ends at once.
    ''' </summary>
    Private Shared Function WalkNodes(nodes As TreeNodeCollection, visitor As Func(Of TreeNode, Boolean)) As Boolean
        For Each node As TreeNode In nodes
            If Not visitor(node) Then Return False
            If Not WalkNodes(node.Nodes, visitor) Then Return False
        Next
        Return True
    End Function

    ' ── Bladwijzers ─────────────────────────────────────────────────────

    ''' <summary>Toont de bladwijzers van het document.</summary>
    Public Sub SetBookmarks(items As List(Of BookmarkItem))
        ' Selection and scroll position are read from the old tree before the list is replaced, so
        ' they can be restored by position in the new one.
        Dim selectedPath As List(Of Integer) = GetIndexPath(bookmarkTree.SelectedNode)
        Dim topIndex As Integer = 0
        If bookmarkTree.TopNode IsNot Nothing Then topIndex = GetFlatIndex(bookmarkTree, bookmarkTree.TopNode)
        ' A Nothing argument means an empty list, which shows the "no bookmarks" placeholder.
        _bookmarks = If(items, New List(Of BookmarkItem))
        RebuildBookmarkTree(selectedPath, topIndex)
        ' Completes the rename started in AddBookmark: the host is expected to answer
        ' BookmarksEdited with this call. The edit is posted with BeginInvoke so it starts after
        ' the current rebuild and event handling have finished.
        If _pendingRenamePath IsNot Nothing Then
            Dim path As List(Of Integer) = _pendingRenamePath
            _pendingRenamePath = Nothing
            ' Without a window handle BeginInvoke cannot post, so the pending rename is dropped.
            If IsHandleCreated Then BeginInvoke(New Action(Sub() BeginRenameAt(path)))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole bookmark tree from the model. The scroll position is restored by preorder
    ''' index and the selection by index path, with either one skipped when it no longer resolves to
    ''' a node.
    ''' </summary>
    Private Sub RebuildBookmarkTree(selectedPath As List(Of Integer), topIndex As Integer)
        bookmarkTree.BeginUpdate()
        Try
            bookmarkTree.Nodes.Clear()
            AddBookmarkNodes(bookmarkTree.Nodes, _bookmarks)
            Dim top As TreeNode = GetNodeAtFlatIndex(bookmarkTree, topIndex)
            If top IsNot Nothing Then bookmarkTree.TopNode = top
            Dim selected As TreeNode = GetNodeAtIndexPath(selectedPath)
            If selected IsNot Nothing Then bookmarkTree.SelectedNode = selected
        Finally
            bookmarkTree.EndUpdate()
        End Try
        UpdateEmptyLabels()
    End Sub

    Private Sub AddBookmarkNodes(nodes As TreeNodeCollection, items As List(Of BookmarkItem))
        For Each item As BookmarkItem In items
            Dim node As New TreeNode(If(String.IsNullOrEmpty(item.Title),
                                        Localization.Pick("(untitled)", "(zonder titel)"), item.Title)) With {.Tag = item}
            ' PageIndex is zero-based and shown one-based, so 0 becomes "Page 1"; a negative index
            ' gets no tooltip.
            If item.PageIndex >= 0 Then node.ToolTipText = Localization.Pick("Page ", "Pagina ") & (item.PageIndex + 1).ToString
            nodes.Add(node)
            AddBookmarkNodes(node.Nodes, item.Children)
            _settingOpenState = True
            Try
                ' Expanding is done after the children are added, because a node with no children
                ' cannot be expanded. New nodes start collapsed, so items with IsOpen False need
                ' no action.
                If item.IsOpen AndAlso node.Nodes.Count > 0 Then node.Expand()
            Finally
                _settingOpenState = False
            End Try
        Next
    End Sub

    Private Sub SetOpenState(node As TreeNode, value As Boolean)
        ' Skips updates made while AddBookmarkNodes restores the stored state; only user expand
        ' and collapse reach the model.
        If _settingOpenState Then Return
        Dim item As BookmarkItem = TryCast(node?.Tag, BookmarkItem)
        ' Changes only IsOpen and raises no BookmarksEdited, so opening or closing a branch does
        ' not count as an edit.
        If item IsNot Nothing Then item.IsOpen = value
    End Sub

    ''' <summary>
    ''' Builds the list of sibling indices from the root down, for example the second child of the
    ''' third root gives [2, 1]; Nothing yields an empty list.
    ''' </summary>
    Private Function GetIndexPath(node As TreeNode) As List(Of Integer)
        Dim path As New List(Of Integer)
        While node IsNot Nothing
            path.Insert(0, node.Index)
            node = node.Parent
        End While
        Return path
    End Function

    ''' <summary>
    ''' Follows an index path into the current tree, clamping each index to the last existing child
    ''' and stopping early when a level has no children. For example, [3, 1] with two roots and a
    ''' childless second root returns that second root.
    ''' </summary>
    Private Function GetNodeAtIndexPath(path As List(Of Integer)) As TreeNode
        If path Is Nothing OrElse path.Count = 0 Then Return Nothing
        Dim children As TreeNodeCollection = bookmarkTree.Nodes
        Dim found As TreeNode = Nothing
        For Each index As Integer In path
            If children.Count = 0 Then Exit For
            found = children(Math.Min(index, children.Count - 1))
            children = found.Nodes
        Next
        Return found
    End Function

    Private Sub BookmarkTree_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' Selecting on every button, including the right one, makes the context menu act on the
        ' node that was clicked.
        bookmarkTree.SelectedNode = e.Node
        If e.Button = MouseButtons.Left Then
            ' Een klik op het plus/min-teken klapt alleen in of uit.
            Dim hit As TreeViewHitTestInfo = bookmarkTree.HitTest(e.Location)
            ' A missing hit-test result is treated as a click on the label, so the bookmark is
            ' still activated.
            If hit Is Nothing OrElse hit.Location <> TreeViewHitTestLocations.PlusMinus Then
                Dim item As BookmarkItem = TryCast(e.Node.Tag, BookmarkItem)
                If item IsNot Nothing Then RaiseEvent BookmarkActivated(item)
            End If
        End If
    End Sub

    Private Sub BookmarkTree_KeyDown(sender As Object, e As KeyEventArgs)
        ' KeyData includes modifiers, so Ctrl+Up and Ctrl+Down match only with Ctrl held, and
        ' plain arrow keys keep their normal tree navigation.
        Select Case e.KeyData
            Case Keys.Enter
                Dim item As BookmarkItem = SelectedBookmark()
                If item IsNot Nothing Then RaiseEvent BookmarkActivated(item)
                e.Handled = True
            Case Keys.F2
                RenameSelected()
                e.Handled = True
            Case Keys.Delete
                DeleteSelected()
                e.Handled = True
            Case Keys.Control Or Keys.Up
                MoveSelected(-1)
                e.Handled = True
            Case Keys.Control Or Keys.Down
                MoveSelected(1)
                e.Handled = True
        End Select
    End Sub

    Private Function SelectedBookmark() As BookmarkItem
        Return TryCast(bookmarkTree.SelectedNode?.Tag, BookmarkItem)
    End Function

    Private Function MayEdit() As Boolean
        ' With no callback assigned, editing is always allowed; otherwise the callback is asked on
        ' every edit attempt.
        Return CanEditBookmarks Is Nothing OrElse CanEditBookmarks.Invoke()
    End Function

    Private Sub BookmarkTree_BeforeLabelEdit(sender As Object, e As NodeLabelEditEventArgs)
        ' Cancelling here prevents the in-place editor from opening at all when edits are not
        ' allowed.
        If Not MayEdit() Then e.CancelEdit = True
    End Sub

    Private Sub BookmarkTree_AfterLabelEdit(sender As Object, e As NodeLabelEditEventArgs)
        ' Label is Nothing when the user cancelled or left the text unchanged.
        If e.Label Is Nothing Then Return ' Bewerking geannuleerd.
        Dim title As String = e.Label.Trim
        If title.Length = 0 Then
            ' A title that is empty after trimming is refused; CancelEdit restores the previous
            ' text.
            e.CancelEdit = True
            Return
        End If
        Dim item As BookmarkItem = TryCast(e.Node.Tag, BookmarkItem)
        ' The trimmed text is stored, and an unchanged title raises no event.
        If item IsNot Nothing AndAlso item.Title <> title Then
            item.Title = title
            ' The event is posted rather than raised directly, so a handler that calls
            ' SetBookmarks does not clear the tree while it is still inside its label-edit
            ' notification.
            BeginInvoke(New Action(Sub() RaiseEvent BookmarksEdited(_bookmarks)))
        End If
    End Sub

    Private Sub BuildBookmarkMenu()
        Dim [goTo] As New ToolStripMenuItem(Localization.Pick("&Go to Bookmark", "&Ga naar bladwijzer"), Nothing,
                                            Sub()
                                                Dim item As BookmarkItem = SelectedBookmark()
                                                If item IsNot Nothing Then RaiseEvent BookmarkActivated(item)
                                            End Sub)
        Dim newBookmark As New ToolStripMenuItem(Localization.Pick("&New Bookmark", "&Nieuwe bladwijzer"), Nothing, Sub() AddBookmark(False))
        Dim newChild As New ToolStripMenuItem(Localization.Pick("New &Child Bookmark", "Nieuwe &onderliggende bladwijzer"), Nothing, Sub() AddBookmark(True))
        Dim rename As New ToolStripMenuItem(Localization.Pick("&Rename", "&Naam wijzigen"), Nothing, Sub() RenameSelected()) With {.ShortcutKeyDisplayString = "F2"}
        Dim resetDestination As New ToolStripMenuItem(Localization.Pick("&Set Destination to Current View", "&Bestemming = huidige weergave"), Nothing, Sub() SetDestinationOfSelected())
        Dim delete As New ToolStripMenuItem(Localization.Pick("&Delete", "&Verwijderen"), Nothing, Sub() DeleteSelected()) With {.ShortcutKeyDisplayString = "Del"}
        Dim moveUp As New ToolStripMenuItem(Localization.Pick("Move &Up", "Om&hoog"), Nothing, Sub() MoveSelected(-1))
        Dim moveDown As New ToolStripMenuItem(Localization.Pick("Move Do&wn", "Om&laag"), Nothing, Sub() MoveSelected(1))
        Dim moveOut As New ToolStripMenuItem(Localization.Pick("Move &Out", "Niveau &hoger"), Nothing, Sub() OutdentSelected())
        Dim moveIn As New ToolStripMenuItem(Localization.Pick("Move &In", "Niveau &lager"), Nothing, Sub() IndentSelected())
        Dim expandAll As New ToolStripMenuItem(Localization.Pick("E&xpand All", "Alles &uitklappen"), Nothing, Sub() bookmarkTree.ExpandAll())
        Dim collapseAll As New ToolStripMenuItem(Localization.Pick("Colla&pse All", "Alles in&klappen"), Nothing, Sub() bookmarkTree.CollapseAll())
        bookmarkMenu.Items.AddRange({[goTo], New ToolStripSeparator,
                                     newBookmark, newChild, rename, resetDestination, delete, New ToolStripSeparator,
                                     moveUp, moveDown, moveOut, moveIn, New ToolStripSeparator,
                                     expandAll, collapseAll})
        ' Recomputes enabled states each time the menu opens. New Bookmark, Expand All and
        ' Collapse All always stay available, Move Out needs a parent node, and Move In needs a
        ' previous sibling.
        AddHandler bookmarkMenu.Opening, Sub(s As Object, e As CancelEventArgs)
                                             Dim has = (SelectedBookmark() IsNot Nothing)
                                             [goTo].Enabled = has
                                             newChild.Enabled = has
                                             rename.Enabled = has
                                             resetDestination.Enabled = has
                                             delete.Enabled = has
                                             moveUp.Enabled = has
                                             moveDown.Enabled = has
                                             moveOut.Enabled = has AndAlso (bookmarkTree.SelectedNode.Parent IsNot Nothing)
                                             moveIn.Enabled = has AndAlso (bookmarkTree.SelectedNode.Index > 0)
                                         End Sub
    End Sub

    ''' <summary>
    ''' Returns the model list that holds the node's item: the top-level list for root nodes,
    ''' otherwise the parent item's Children; it returns Nothing when the parent's Tag is not a
    ''' BookmarkItem.
    ''' </summary>
    Private Function GetSiblingList(node As TreeNode) As List(Of BookmarkItem)
        If node Is Nothing Then Return Nothing
        If node.Parent Is Nothing Then Return _bookmarks
        Dim parentItem As BookmarkItem = TryCast(node.Parent.Tag, BookmarkItem)
        Return parentItem?.Children
    End Function

    ''' <summary>
    ''' Common tail of every structural edit: rebuild while keeping the scroll position, select the
    ''' given item again by reference because node objects do not survive the rebuild, then notify
    ''' the host.
    ''' </summary>
    Private Sub CommitStructure(selectItem As BookmarkItem)
        Dim topIndex As Integer = 0
        If bookmarkTree.TopNode IsNot Nothing Then topIndex = GetFlatIndex(bookmarkTree, bookmarkTree.TopNode)
        ' Passes no index path, because after a move the old position would point at a different
        ' bookmark; selection is restored by reference below.
        RebuildBookmarkTree(Nothing, topIndex)
        If selectItem IsNot Nothing Then
            WalkNodes(bookmarkTree.Nodes, Function(n)
                                              If n.Tag Is selectItem Then
                                                  bookmarkTree.SelectedNode = n
                                                  n.EnsureVisible()
                                                  Return False
                                              End If
                                              Return True
                                          End Function)
        End If
        RaiseEvent BookmarksEdited(_bookmarks)
    End Sub

    ' ── Aanroepen vanuit Ribbon en sneltoetsen ──────────────────────────

    ''' <summary>Of er een bladwijzer geselecteerd is om van te navigeren.</summary>
    Public ReadOnly Property HasSelectedBookmark As Boolean
        Get
            ' Lets callers outside the panel enable or disable bookmark commands based on the
            ' current selection.
            Return SelectedBookmark() IsNot Nothing
        End Get
    End Property

    Public Sub SetSelectedBookmarkDestination()
        SetDestinationOfSelected()
    End Sub

    ''' <summary>Maakt een nieuwe bladwijzer op de huidige weergave.</summary>
    Public Sub AddBookmark(asChild As Boolean)
        ' Does nothing when edits are vetoed, when no view callback is set, or when the callback
        ' returns Nothing.
        If Not MayEdit() OrElse CreateBookmarkAtView Is Nothing Then Return
        Dim bm As BookmarkItem = CreateBookmarkAtView.Invoke()
        If bm Is Nothing Then Return
        If String.IsNullOrWhiteSpace(bm.Title) Then
            bm.Title = Localization.Pick("Untitled", "Naamloos")
        End If
        ' A new bookmark always counts as having a changed destination.
        bm.DestinationChanged = True
        Dim selected As TreeNode = bookmarkTree.SelectedNode
        Dim selectedItem As BookmarkItem = SelectedBookmark()
        ' As a child, the bookmark is appended after the selection's existing children and the
        ' parent is opened so it shows. Otherwise it goes directly after the selection among its
        ' siblings, or at the end of the top level when nothing is selected.
        If asChild AndAlso selectedItem IsNot Nothing Then
            selectedItem.Children.Add(bm)
            selectedItem.IsOpen = True
        ElseIf selected IsNot Nothing Then
            GetSiblingList(selected).Insert(selected.Index + 1, bm)
        Else
            _bookmarks.Add(bm)
        End If
        ' Switches to the Bookmarks tab so the user sees the new entry, which also raises
        ' TabChanged.
        tabs.SelectedTab = tabBookmarks
        Dim topIndex As Integer = 0
        If bookmarkTree.TopNode IsNot Nothing Then topIndex = GetFlatIndex(bookmarkTree, bookmarkTree.TopNode)
        RebuildBookmarkTree(Nothing, topIndex)
        ' Zoek het knooppunt van de nieuwe bladwijzer en begin met het benoemen ervan.
        Dim newNode As TreeNode = Nothing
        ' The new node is found by reference, because the rebuild replaced every node.
        WalkNodes(bookmarkTree.Nodes, Function(n)
                                          If n.Tag Is bm Then
                                              newNode = n
                                              Return False
                                          End If
                                          Return True
                                      End Function)
        If newNode IsNot Nothing Then
            bookmarkTree.SelectedNode = newNode
            newNode.EnsureVisible()
            ' Na de rebuild (dus even later) opnieuw pakken en dan pas bewerken.
            _pendingRenamePath = GetIndexPath(newNode)
        End If
        RaiseEvent BookmarksEdited(_bookmarks)
    End Sub

    ''' <summary>Maakt een nieuwe bladwijzer naar de gegeven plek op een pagina.</summary>
    Public Sub AddBookmarkForPage(pageIndex As Integer, visualTop As Single)
        ' Adds a top-level or sibling bookmark pointing at the given spot instead of the current
        ' view, titled after the one-based page number.
        WithDestination(pageIndex, visualTop, Sub() AddBookmark(False))
    End Sub

    ''' <summary>Laat de geselecteerde bladwijzer naar de gegeven plek op een pagina wijzen.</summary>
    Public Sub MoveSelectedBookmark(pageIndex As Integer, visualTop As Single)
        ' Changes only the destination of the selected bookmark; the generated title is not used,
        ' because SetDestinationOfSelected copies only PageIndex and VisualTop.
        WithDestination(pageIndex, visualTop, AddressOf SetDestinationOfSelected)
    End Sub

    ''' <summary>Tekent de tabs opnieuw, zodat een tijdelijke markering verdwijnt.</summary>
    Public Sub ClearTemporaryHighlight()
        ' Passing True repaints the tab control together with its child controls.
        tabs.Invalidate(True)
    End Sub

    ' Runs action while CreateBookmarkAtView answers the given spot instead of the current view.
    Private Sub WithDestination(pageIndex As Integer, visualTop As Single, action As Action)
        Dim atView = CreateBookmarkAtView
        ' The title is one-based, so pageIndex 4 gives "Page 5". It is not blank, so AddBookmark
        ' keeps it instead of the "Untitled" default.
        CreateBookmarkAtView = Function() New BookmarkItem With {
            .Title = Localization.Pick("Page ", "Pagina ") & (pageIndex + 1).ToString(),
            .PageIndex = pageIndex,
            .VisualTop = visualTop}
        Try
            action()
        Finally
            ' Restored in Finally, so the host's callback comes back even if the action throws.
            CreateBookmarkAtView = atView
        End Try
    End Sub

    ''' <summary>
    ''' Runs later through BeginInvoke after SetBookmarks, so the path is resolved against the
    ''' rebuilt tree; GetNodeAtIndexPath clamps an out-of-range path to the nearest existing node.
    ''' </summary>
    Private Sub BeginRenameAt(path As List(Of Integer))
        Dim node As TreeNode = GetNodeAtIndexPath(path)
        If node Is Nothing Then Return
        tabs.SelectedTab = tabBookmarks
        bookmarkTree.SelectedNode = node
        node.EnsureVisible()
        ' Focus is moved to the tree first so the label editor that BeginEdit opens receives the
        ' user's typing.
        bookmarkTree.Focus()
        node.BeginEdit()
    End Sub

    Private Sub RenameSelected()
        Dim node As TreeNode = bookmarkTree.SelectedNode
        ' Rename is gated by MayEdit here as well as in BeforeLabelEdit.
        If node IsNot Nothing AndAlso MayEdit() Then node.BeginEdit()
    End Sub

    Private Sub SetDestinationOfSelected()
        Dim item As BookmarkItem = SelectedBookmark()
        ' Needs a selection, edit permission and a view callback; a Nothing result from the
        ' callback also leaves the bookmark unchanged.
        If item Is Nothing OrElse Not MayEdit() OrElse CreateBookmarkAtView Is Nothing Then Return
        Dim fresh As BookmarkItem = CreateBookmarkAtView.Invoke()
        If fresh Is Nothing Then Return
        ' Only the destination is copied; the title, children and open state of the existing
        ' bookmark stay as they were.
        item.PageIndex = fresh.PageIndex
        item.VisualTop = fresh.VisualTop
        item.DestinationChanged = True
        CommitStructure(item)
    End Sub

    Private Sub DeleteSelected()
        Dim node As TreeNode = bookmarkTree.SelectedNode
        Dim item As BookmarkItem = SelectedBookmark()
        If item Is Nothing OrElse Not MayEdit() Then Return
        ' Only a bookmark with children asks for confirmation, since its whole subtree goes with
        ' it; a childless bookmark is deleted without asking.
        If item.Children.Count > 0 AndAlso
           System.Windows.Forms.MessageBox.Show(Me.FindForm(),
           Localization.Pick("Delete this bookmark and the bookmarks under it?", "Deze bladwijzer en de bladwijzers eronder verwijderen?"),
           Localization.Pick("Delete Bookmark", "Bladwijzer verwijderen"), System.Windows.Forms.MessageBoxButtons.YesNo,
           System.Windows.Forms.MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Return
        Dim siblings As List(Of BookmarkItem) = GetSiblingList(node)
        If siblings Is Nothing Then Return
        Dim index As Integer = siblings.IndexOf(item)
        siblings.Remove(item)
        Dim nextItem As BookmarkItem = Nothing
        If siblings.Count > 0 Then
            ' Selects the item that moved into the deleted slot, or the new last sibling: deleting
            ' the third of [a, b, c] leaves [a, b] and selects b. When no siblings remain, the
            ' parent is selected, and for an emptied top level nothing is.
            nextItem = siblings(Math.Min(index, siblings.Count - 1))
        ElseIf node.Parent IsNot Nothing Then
            nextItem = TryCast(node.Parent.Tag, BookmarkItem)
        End If
        CommitStructure(nextItem)
    End Sub

    ''' <summary>
    ''' Direction is -1 for up and +1 for down, and a bookmark moves only among its siblings under
    ''' the same parent.
    ''' </summary>
    Private Sub MoveSelected(direction As Integer)
        Dim node As TreeNode = bookmarkTree.SelectedNode
        Dim item As BookmarkItem = SelectedBookmark()
        If item Is Nothing OrElse Not MayEdit() Then Return
        Dim siblings As List(Of BookmarkItem) = GetSiblingList(node)
        Dim index As Integer = siblings.IndexOf(item)
        Dim newIndex As Integer = index + direction
        ' At either end the move is ignored, for example index 0 with direction -1 gives -1.
        If newIndex < 0 OrElse newIndex >= siblings.Count Then Return
        siblings.RemoveAt(index)
        siblings.Insert(newIndex, item)
        CommitStructure(item)
    End Sub

    Private Sub IndentSelected()
        Dim node As TreeNode = bookmarkTree.SelectedNode
        Dim item As BookmarkItem = SelectedBookmark()
        If item Is Nothing OrElse node.Index = 0 OrElse Not MayEdit() Then Return
        Dim siblings As List(Of BookmarkItem) = GetSiblingList(node)
        Dim index As Integer = siblings.IndexOf(item)
        ' The previous sibling becomes the new parent and the item is appended after that
        ' sibling's existing children, so [a, b, c] with c selected becomes [a, b] with c as b's
        ' last child.
        Dim newParent As BookmarkItem = siblings(index - 1)
        siblings.RemoveAt(index)
        newParent.Children.Add(item)
        ' Opening the new parent keeps the moved bookmark visible after the rebuild.
        newParent.IsOpen = True
        CommitStructure(item)
    End Sub

    Private Sub OutdentSelected()
        Dim node As TreeNode = bookmarkTree.SelectedNode
        Dim item As BookmarkItem = SelectedBookmark()
        If item Is Nothing OrElse node.Parent Is Nothing OrElse Not MayEdit() Then Return
        Dim parent As BookmarkItem = TryCast(node.Parent.Tag, BookmarkItem)
        Dim grandSiblings As List(Of BookmarkItem) = GetSiblingList(node.Parent)
        If parent Is Nothing OrElse grandSiblings Is Nothing Then Return
        parent.Children.Remove(item)
        ' The item is placed directly after its former parent, so parent P with children x and y
        ' becomes P with y, followed by x at P's level.
        grandSiblings.Insert(grandSiblings.IndexOf(parent) + 1, item)
        CommitStructure(item)
    End Sub
End Class
