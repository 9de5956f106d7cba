Imports System.Drawing

''' <summary>
''' Simple export-friendly record for a text-markup object.
''' </summary>
Public Class PdfExportTextMarkup

    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property Kind As String = "Highlight"
    ''' <summary>
    ''' Defaults match TextMarkupObject: a Highlight in yellow, RGB 255, 230, 0.
    ''' </summary>
    Public Property MarkupColor As Color = Color.FromArgb(255, 230, 0)
    Public Property Rects As New List(Of RectangleF)

End Class
