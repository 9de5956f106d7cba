''' <summary>
''' Minimal memento capturing a stamp's mutable properties so property-dialog
''' edits can be undone.
''' </summary>
Public Class StampState
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single
    Public Property Rotation As Single
    Public Property StampText As String = ""
    Public Property Subtitle As String = ""
    Public Property ShowSubtitle As Boolean = True
    Public Property StampColor As Color

    ''' <summary>
    ''' Copies the nine values that ApplyTo writes back; strings are immutable and Color is a
    ''' structure, so the snapshot stays fixed when the stamp is edited later.
    ''' </summary>
    Public Shared Function Capture(ByVal stamp As StampObject) As StampState
        Return New StampState() With {
            .X = stamp.X,
            .Y = stamp.Y,
            .Width = stamp.Width,
            .Height = stamp.Height,
            .Rotation = stamp.Rotation,
            .StampText = stamp.StampText,
            .Subtitle = stamp.Subtitle,
            .ShowSubtitle = stamp.ShowSubtitle,
            .StampColor = stamp.StampColor
        }
    End Function

    ''' <summary>
    ''' Restores every captured value, so calling Capture, then making edits, then calling ApplyTo
    ''' returns the stamp to its captured state.
    ''' </summary>
    Public Sub ApplyTo(ByVal stamp As StampObject)
        stamp.X = X
        stamp.Y = Y
        stamp.Width = Width
        stamp.Height = Height
        ' Rotation is restored together with size and position, so GetRotatedBounds afterwards
        ' gives the captured bounds again.
        stamp.Rotation = Rotation
        stamp.StampText = StampText
        stamp.Subtitle = Subtitle
        stamp.ShowSubtitle = ShowSubtitle
        stamp.StampColor = StampColor
    End Sub
End Class
