Partial Class StartPanel

    Private ReadOnly content As New FlowLayoutPanel()
    Private ReadOnly lblTitle As New Label()
    Private ReadOnly lblSubtitle As New Label()
    Private ReadOnly buttons As New FlowLayoutPanel()
    Private ReadOnly btnOpen As New Button()
    Private ReadOnly btnNew As New Button()
    Private ReadOnly lblRecent As New Label()
    Private ReadOnly recentList As New FlowLayoutPanel()
    Private ReadOnly lblTip As New Label()

End Class
