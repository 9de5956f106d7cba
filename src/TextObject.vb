''' <summary>
''' Represents a text object placed on a PDF page.
''' </summary>
Public Class TextObject
    Inherits EditorObject

    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single

    Public Property Text As String
    Public Property FontFamily As String
    Public Property FontSize As Single
    Public Property TextColor As System.Drawing.Color
    Public Property Bold As Boolean
    Public Property Italic As Boolean
    Public Property Underline As Boolean
    ''' <summary>
    ''' BorderColor and BorderWidth keep their values while BorderEnabled is False, so turning the
    ''' border on shows them.
    ''' </summary>
    Public Property BorderEnabled As Boolean
    Public Property BorderColor As System.Drawing.Color
    Public Property BorderWidth As Single
    Public Property Rotation As Integer

    ''' <summary>
    ''' A new object starts with empty black Segoe UI text at size 12. It is underlined but neither
    ''' bold nor italic, sits in a 180 by 40 box, and has no border or rotation. X and Y stay at
    ''' zero.
    ''' </summary>
    Public Sub New()
        Text = ""
        FontFamily = "Segoe UI"
        FontSize = 12
        TextColor = System.Drawing.Color.Black
        Bold = False
        Italic = False
        BorderEnabled = False
        BorderColor = System.Drawing.Color.Black
        BorderWidth = 1.0F
        Width = 180
        Height = 40
        Underline = True
        Rotation = 0
    End Sub

End Class
