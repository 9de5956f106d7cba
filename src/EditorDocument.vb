Imports System.Collections.Generic

''' <summary>
''' Represents a complete document in the editor, composed of multiple pages.
''' Each page has its own dimensions, rotation, and list of vector objects.
''' </summary>
Public Class EditorDocument
    ''' <summary>
    ''' Gets or sets the PDF file path.
    ''' </summary>
    Public Property FilePath As String

    ''' <summary>
    ''' Gets or sets whether the document has unsaved changes.
    ''' </summary>
    Public Property IsModified As Boolean

    ''' <summary>
    ''' Gets or sets the list of page definitions, indexed by page number.
    ''' </summary>
    Public ReadOnly Property Pages As List(Of EditorPage)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EditorDocument"/> class.
    ''' </summary>
    Public Sub New()
        ' The Pages reference is read-only, but the list itself is mutable, and the manager adds
        ' pages to it directly.
        Pages = New List(Of EditorPage)()
    End Sub

    ''' <summary>
    ''' Returns the total number of pages in the document.
    ''' </summary>
    ''' <returns>The number of pages.</returns>
    Public ReadOnly Property PageCount As Integer
        Get
            Return Pages.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the page at the specified index.
    ''' </summary>
    ''' <param name="pageIndex">Zero-based index of the page.</param>
    ''' <returns>The <see cref="EditorPage"/> at the specified index or Nothing if not found.</returns>
    Public Function GetPage(ByVal pageIndex As Integer) As EditorPage
        ' Out-of-range indexes, including negative ones, return Nothing instead of throwing. Every
        ' command relies on this to turn a missing page into a no-op.
        If pageIndex < 0 OrElse pageIndex >= Pages.Count Then
            Return Nothing
        End If

        Return Pages(pageIndex)
    End Function

    ''' <summary>
    ''' Clears the document, removing all pages and objects.
    ''' </summary>
    Public Sub Clear()
        Pages.Clear()
        ' After Clear, FilePath is an empty string, not Nothing.
        FilePath = ""
        IsModified = False
    End Sub
End Class
