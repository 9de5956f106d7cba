''' <summary>
''' Holds one node of a bookmark tree: title, 0-based target page (default -1), vertical position
''' (NaN until set), open and destination-changed flags, and child bookmarks.
''' </summary>
Public Class BookmarkItem
    Public Property Title As String = ""          '表示名
    Public Property PageIndex As Integer = -1    '対象ページ (0-based)
    Public Property VisualTop As Single = Single.NaN
    Public Property IsOpen As Boolean = False
    Public Property SourceNumber As Integer = 0    'Bookmark.Number
    Public Property DestinationChanged As Boolean = False
    Public Property Children As New List(Of BookmarkItem)
End Class
