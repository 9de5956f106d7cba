''' <summary>
''' Plain data holders with only auto-properties and no behaviour. One describes a rectangle or,
''' when IsEllipse is set, an ellipse, with line and optional fill styling. The other describes a
''' text box with font, colour, border and an integer rotation. Both carry PageIndex and ObjectId so
''' each item is tied to a page and an object.
''' </summary>
Public Class PdfExportRectangle
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single
    Public Property LineColor As Color
    Public Property LineWidth As Single
    Public Property FillEnabled As Boolean
    Public Property FillColor As Color
    Public Property FillOpacity As Single
    Public Property IsEllipse As Boolean
End Class

''' <summary>
''' The position and size properties match the rectangle's, so both kinds of item can be placed in
''' the same way. Bold, Italic and Underline are independent flags, and the border settings have
''' their own colour and width.
''' </summary>
Public Class PdfExportText
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single
    Public Property Height As Single
    Public Property Text As String
    Public Property FontFamily As String
    Public Property FontSize As Single
    Public Property TextColor As Color
    Public Property Bold As Boolean
    Public Property Italic As Boolean
    Public Property Underline As Boolean
    Public Property BorderEnabled As Boolean
    Public Property BorderColor As Color
    Public Property BorderWidth As Single
    Public Property Rotation As Integer
End Class
