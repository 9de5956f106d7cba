''' <summary>
''' Value holder that captures a note and its arrow together, so the pair can later be rebuilt as
''' new objects. FromObjects copies fields out of existing objects. CreateNote and CreateArrow build
''' fresh instances from the stored values and link them again: the note's ArrowId is set to
''' ArrowId, and the arrow's OwnerObjectId is set to NoteId. The single PageIndex comes from the
''' note and is applied to both rebuilt objects.
''' </summary>
Public Class NoteArrowSnapshot
    Public Property NoteId As Guid
    Public Property ArrowId As Guid
    Public Property PageIndex As Integer

    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single

    Public Property Title As String
    Public Property Text As String
    Public Property FontSize As Single
    Public Property BackgroundColor As Color
    Public Property ForeColor As Color
    Public Property BorderColor As Color

    Public Property AutoSizeToText As Boolean

    Public Property ArrowEndX As Single
    Public Property ArrowEndY As Single
    Public Property ArrowHeadLength As Single
    Public Property ArrowHeadWidth As Single
    Public Property ArrowLineWidth As Single
    Public Property ArrowColor As Color

    Public Property Rotation As Integer
    ''' <summary>
    ''' The defaults for Padding and ArrowHeadStyle only matter when a snapshot is built without
    ''' FromObjects, because FromObjects overwrites both values.
    ''' </summary>
    Public Property Padding As Single = 6.0F
    Public Property ImportedOldNote As Boolean
    Public Property ArrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow

    Public Shared Function FromObjects(note As NoteObject, arrow As ArrowObject) As NoteArrowSnapshot
        If note Is Nothing Then
            Throw New ArgumentNullException(NameOf(note))
        End If

        If arrow Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrow))
        End If

        ' ArrowId is read from arrow.Id rather than note.ArrowId, and the arrow's own PageIndex is
        ' not recorded. The rebuilt pair therefore always shares the note's page. Color values are
        ' structures, so they are copied.
        Return New NoteArrowSnapshot() With {
            .NoteId = note.Id,
            .ArrowId = arrow.Id,
            .PageIndex = note.PageIndex,
            .X = note.X,
            .Y = note.Y,
            .Width = note.Width,
            .Height = note.Height,
            .Title = note.Title,
            .Text = note.Text,
            .FontSize = note.FontSize,
            .BackgroundColor = note.BackgroundColor,
            .ForeColor = note.ForeColor,
            .BorderColor = note.BorderColor,
            .AutoSizeToText = note.AutoSizeToText,
            .ArrowEndX = arrow.EndX,
            .ArrowEndY = arrow.EndY,
            .ArrowHeadLength = arrow.HeadLength,
            .ArrowHeadWidth = arrow.HeadWidth,
            .ArrowLineWidth = arrow.LineWidth,
            .ArrowColor = arrow.LineColor,
            .Rotation = note.Rotation,
            .Padding = note.Padding,
            .ImportedOldNote = note.ImportedOldNote,
            .ArrowHeadStyle = arrow.HeadStyle
        }
    End Function

    ''' <summary>
    ''' Each call creates a new NoteObject that reuses NoteId. Calling it twice therefore gives two
    ''' distinct objects with the same Id.
    ''' </summary>
    Public Function CreateNote() As NoteObject
        Return New NoteObject() With {
            .Id = NoteId,
            .ArrowId = ArrowId,
            .PageIndex = PageIndex,
            .X = X,
            .Y = Y,
            .Width = Width,
            .Height = Height,
            .Title = Title,
            .Text = Text,
            .FontSize = FontSize,
            .BackgroundColor = BackgroundColor,
            .ForeColor = ForeColor,
            .BorderColor = BorderColor,
            .AutoSizeToText = AutoSizeToText,
            .Rotation = Rotation,
            .Padding = Padding,
            .ImportedOldNote = ImportedOldNote
        }
    End Function

    ''' <summary>
    ''' The arrow is rebuilt from its end point, head size, line width, color and style only. Its
    ''' start position is not part of the snapshot. OwnerObjectId ties it to the note created by
    ''' CreateNote.
    ''' </summary>
    Public Function CreateArrow() As ArrowObject
        Return New ArrowObject() With {
            .Id = ArrowId,
            .OwnerObjectId = NoteId,
            .PageIndex = PageIndex,
            .EndX = ArrowEndX,
            .EndY = ArrowEndY,
            .HeadLength = ArrowHeadLength,
            .HeadWidth = ArrowHeadWidth,
            .LineWidth = ArrowLineWidth,
            .LineColor = ArrowColor,
            .HeadStyle = ArrowHeadStyle
        }
    End Function
End Class
