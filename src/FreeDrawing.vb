''' <summary>
''' Plain property classes describe each kind of drawing object: notes with an embedded arrow,
''' straight lines, free arrows, rectangles or ellipses, text boxes, images and ink. They have no
''' methods and share no state. Defaults come from auto-property initializers, so a new instance is
''' complete apart from its Guid, positions and image bytes. Colors are packed into 32-bit Integers.
''' </summary>
Public Class NoteMetadata
    Public Property Version As Integer = 7
    ''' <summary>
    ''' Starts as Guid.Empty and nothing here assigns a fresh one, so two new notes hold the same
    ''' value until one is set.
    ''' </summary>
    Public Property NoteId As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single = 180F
    Public Property Height As Single = 60F
    Public Property Title As String = ""
    Public Property Text As String = ""
    Public Property FontSize As Single = 9F
    Public Property Padding As Single = 6F
    Public Property Rotation As Integer = 0
    Public Property AutoSizeToText As Boolean = True
    Public Property ImportedOldNote As Boolean = False
    ''' <summary>
    ''' VB reads hex literals above &amp;H7FFFFFFF as negative Integers, so this default is -76 and
    ''' the &amp;HFF000000 default below is -16777216.
    ''' </summary>
    Public Property BackgroundColor As Integer = &HFFFFFFB4
    Public Property ForeColor As Integer = &HFF000000
    Public Property BorderColor As Integer = &HFFB49600
    ''' <summary>
    ''' The initializer gives every note its own arrow object, so Arrow is not Nothing after
    ''' construction unless reassigned. Its head defaults of 10 by 5 are smaller than a free arrow's
    ''' 12 by 7.
    ''' </summary>
    Public Property Arrow As New NoteArrowMetadata
End Class

Public Class NoteArrowMetadata
    Public Property Id As Guid
    Public Property EndX As Single
    Public Property EndY As Single
    Public Property HeadLength As Single = 10F
    Public Property HeadWidth As Single = 5F
    Public Property LineWidth As Single = 2F
    Public Property LineColor As Integer = &HFFFF0000
    Public Property HeadStyle As Integer = 0
End Class

Public Class LineMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    Public Property StartX As Single
    Public Property StartY As Single
    Public Property EndX As Single
    Public Property EndY As Single
    Public Property LineWidth As Single = 2F
    Public Property LineColor As Integer = &HFF000000
End Class

Public Class FreeArrowMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    Public Property StartX As Single
    Public Property StartY As Single
    Public Property EndX As Single
    Public Property EndY As Single
    Public Property LineWidth As Single = 2F
    Public Property LineColor As Integer = &HFF000000
    Public Property HeadLength As Single = 12F
    Public Property HeadWidth As Single = 7F
    Public Property HeadStyle As Integer = 0
    Public Property HasStartHead As Boolean = False
    Public Property StartHeadStyle As Integer = 0
End Class

Public Class RectangleMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    Public Property X As Single
    Public Property Y As Single
    ''' <summary>
    ''' Width and Height start at zero, unlike the text and image defaults, so a new rectangle has
    ''' no extent until sized.
    ''' </summary>
    Public Property Width As Single
    Public Property Height As Single
    Public Property LineWidth As Single = 2F
    Public Property LineColor As Integer = &HFF000000
    Public Property FillEnabled As Boolean = False
    Public Property FillColor As Integer = &HFFFFFFFF
    ''' <summary>
    ''' Default 100, and these properties enforce no range on assigned values.
    ''' </summary>
    Public Property FillOpacity As Integer = 100
    Public Property IsEllipse As Boolean = False
End Class

Public Class TextMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single = 180F
    Public Property Height As Single = 40F
    Public Property Text As String = ""
    Public Property FontFamily As String = "Segoe UI"
    Public Property FontSize As Single = 12F
    Public Property TextColor As Integer = &HFF000000
    Public Property Bold As Boolean = False
    Public Property Italic As Boolean = False
    Public Property Underline As Boolean = False
    Public Property BorderEnabled As Boolean = False
    Public Property BorderColor As Integer = &HFF000000
    Public Property BorderWidth As Single = 1.0F
    Public Property Rotation As Integer = 0
End Class

Public Class ImageMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    Public Property X As Single
    Public Property Y As Single
    Public Property Width As Single = 100F
    Public Property Height As Single = 100F
    Public Property Rotation As Integer = 0
    ''' <summary>
    ''' This is the only reference property left as Nothing by default rather than an empty array.
    ''' </summary>
    Public Property ImageData As Byte()
End Class

Public Class InkMetadata
    Public Property Version As Integer = 2
    Public Property Id As Guid
    ''' <summary>
    ''' Each instance gets its own empty stroke list, and no fixed length is set here for the Single
    ''' arrays.
    ''' </summary>
    Public Property Strokes As New List(Of Single())
    Public Property LineWidth As Single = 2F
    Public Property LineColor As Integer = &HFF000000
    Public Property Opacity As Integer = 100
    Public Property IsHighlighter As Boolean = False
End Class
