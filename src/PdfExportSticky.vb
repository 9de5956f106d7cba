Imports System.Drawing

''' <summary>
''' Simple export-friendly record for a sticky-note object.
''' </summary>
Public Class PdfExportSticky

    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    ''' <summary>
    ''' Only a point is exported; the note has no stored size.
    ''' </summary>
    Public Property X As Single
    Public Property Y As Single

    Public Property Text As String = ""
    Public Property NoteColor As Color = Color.FromArgb(255, 210, 0)
    Public Property IconName As String = "Comment"

End Class
