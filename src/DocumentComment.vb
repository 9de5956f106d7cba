''' <summary>
''' Data classes for comment threads. DocumentComment attaches a comment and its replies to an
''' object through ObjectId. CommentReply is one reply with its own new Guid. CommentPanelItem is
''' one flattened panel entry carrying page, rectangle and reply/edit flags.
''' </summary>
Public Class DocumentComment
    Public Property ObjectId As Guid
    Public Property Author As String = ""
    ''' <summary>
    ''' Both timestamps default to local time at construction, not at save.
    ''' </summary>
    Public Property Created As DateTime = DateTime.Now
    Public Property Modified As DateTime = DateTime.Now
    Public Property CommentText As String = ""
    Public Property Replies As New List(Of CommentReply)
End Class

Public Class CommentReply
    Public Property Id As Guid = Guid.NewGuid()
    Public Property Author As String = ""
    Public Property Created As DateTime = DateTime.Now
    Public Property Text As String = ""
End Class

Public Class CommentPanelItem
    Public Property Key As String = ""
    Public Property ObjectId As Guid = Guid.Empty
    Public Property PageIndex As Integer
    Public Property VisualRect As RectangleF
    Public Property Kind As String = "other"
    Public Property TypeName As String = ""
    Public Property Author As String = ""
    Public Property Created As DateTime
    Public Property Text As String = ""
    Public Property Replies As New List(Of CommentReply)
    ''' <summary>
    ''' By default an item accepts replies, but its text is read-only.
    ''' </summary>
    Public Property CanReply As Boolean = True
    Public Property CanEditText As Boolean = False
End Class
