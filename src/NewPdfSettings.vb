''' <summary>
''' Holds the options for a new PDF: blank pages of a named size, orientation and count, or pages
''' built from image files.
''' </summary>
Public Class NewPdfSettings

    Public Property FromImages As Boolean = False

    Public Property PageSizeName As String = "A4"

    Public Property Landscape As Boolean = False

    Public Property PageCount As Integer = 1

    Public Property ImageFiles As List(Of String) = New List(Of String)()

    Public Property ImagesOnA4 As Boolean = False

End Class
