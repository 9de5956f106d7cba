Imports System

''' <summary>
''' Base class for objects present in the vector editor.
''' </summary>
Public MustInherit Class EditorObject
    ''' <summary>
    ''' Gets or sets the unique object identifier.
    ''' </summary>
    Public Property Id As Guid

    ''' <summary>
    ''' Gets or sets the zero-based index of the page where the object belongs.
    ''' </summary>
    Public Property PageIndex As Integer

    ''' <summary>
    ''' Gets or sets the X coordinate of the object in document space (points).
    ''' </summary>
    Public Property X As Single

    ''' <summary>
    ''' Gets or sets the Y coordinate of the object in document space (points).
    ''' </summary>
    Public Property Y As Single

    ''' <summary>
    ''' Gets or sets the object width in document space (points).
    ''' </summary>
    Public Property Width As Single

    ''' <summary>
    ''' Gets or sets the object height in document space (points).
    ''' </summary>
    Public Property Height As Single

    ''' <summary>
    ''' Gets or sets the object rotation angle in degrees.
    ''' </summary>
    Public Property Rotation As Single

    ''' <summary>
    ''' Gets or sets the Z-order, used to sort display between objects.
    ''' </summary>
    Public Property ZOrder As Integer

    ''' <summary>
    ''' Gets or sets whether the object is locked for editing.
    ''' </summary>
    Public Property IsLocked As Boolean

    ''' <summary>
    ''' Gets or sets whether the object is visible in the editor.
    ''' </summary>
    Public Property IsVisible As Boolean

    ''' <summary>
    ''' Creates a new instance of <see cref="EditorObject"/> with an identifier assigned.
    ''' </summary>
    Protected Sub New()
        ' Commands and the manager find objects only by Id, and each returns the first match. Two
        ' objects sharing an Id therefore cannot be told apart.
        Id = Guid.NewGuid()
        ' New objects start visible and unlocked. PageIndex, ZOrder and the geometry keep their
        ' default of 0.
        IsVisible = True
        IsLocked = False
    End Sub
End Class
