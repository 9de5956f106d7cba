Public Class NoteObject
    Inherits EditorObject
    Public Property Title As String = ""
    Public Property Text As String = ""
    Public Property BackgroundColor As Color = Color.FromArgb(255, 255, 180)
    Public Property ForeColor As Color = Color.Black
    Public Property BorderColor As Color = Color.FromArgb(180, 150, 0)
    Public Property Padding As Single = 6.0F
    Public Property FontSize As Single = 9.0F

    ''' <summary>
    ''' Nothing when the note has no linked arrow.
    ''' </summary>
    Public Property ArrowId As Guid? ' freccia di riferimento (aggiunta come EditorObject)
    Public Property ImportedOldNote As Boolean = False
    Public Property AutoSizeToText As Boolean = True
    ' Rotazione del testo della nota. Aggiunta come proprietà esplicita (0-359 gradi).
    Public Property Rotation As Integer = 0

    ''' <summary>
    ''' Width and Height are inherited, so the default 180 × 60 note size is set here.
    ''' </summary>
    Public Sub New()
        Width = 180.0F
        Height = 60.0F
    End Sub

End Class
