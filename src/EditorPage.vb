Imports System.Collections.Generic

''' <summary>
''' Represents a page within the document, including its geometry,
''' rotation, and collection of vector objects.
''' </summary>
Public Class EditorPage
    ''' <summary>
    ''' Gets or sets the zero-based index of the page in the document.
    ''' </summary>
    Public Property PageIndex As Integer

    ''' <summary>
    ''' Gets or sets the page width in document units (typically points).
    ''' </summary>
    Public Property Width As Single

    ''' <summary>
    ''' Gets or sets the page height in document units (typically points).
    ''' </summary>
    Public Property Height As Single

    ''' <summary>
    ''' Gets or sets the rotation angle of the page (0, 90, 180, 270).
    ''' </summary>
    Public Property Rotation As Integer

    ''' <summary>
    ''' Gets or sets the list of vector objects belonging to the page.
    ''' </summary>
    Public ReadOnly Property Objects As List(Of EditorObject)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EditorPage"/> class.
    ''' </summary>
    Public Sub New()
        ' The list is created once and cannot be replaced. Its order is the order objects were
        ' added, and lookups by Id return the first match in it.
        Objects = New List(Of EditorObject)()
    End Sub
End Class
