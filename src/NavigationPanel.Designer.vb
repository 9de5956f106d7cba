Partial Class NavigationPanel
    Inherits UserControl

    ' ── Widgets ─────────────────────────────────────────────────────────
    Private ReadOnly header As New Panel
    Private ReadOnly btnClose As New Label
    Private ReadOnly tabs As New TabControl
    Private ReadOnly tabLayers As New TabPage
    Private ReadOnly tabBookmarks As New TabPage
    Private ReadOnly layerTools As New ToolStrip
    Private ReadOnly layerTree As New TreeView
    Private ReadOnly lblNoLayers As New Label
    Private ReadOnly bookmarkTools As New ToolStrip
    Private ReadOnly bookmarkTree As New TreeView
    Private ReadOnly lblNoBookmarks As New Label
    Private ReadOnly bookmarkMenu As New ContextMenuStrip
End Class
