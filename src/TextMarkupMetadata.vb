''' <summary>
''' Plain (export-friendly) text-markup snapshot.
''' </summary>
Public Class TextMarkupMetadata

    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property Kind As String = "Highlight"
    ''' <summary>
    ''' Color is stored as a packed Integer rather than a Color value.
    ''' </summary>
    Public Property MarkupColor As Integer = &HFFFFE600
    ''' <summary>
    ''' Each rectangle is a plain Single array, not a RectangleF.
    ''' </summary>
    Public Property Rects As New List(Of Single())
    Public Property MarkedText As String = ""

End Class
