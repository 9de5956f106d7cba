''' <summary>
''' PDF-space representation of a sticky note, used during export.
''' </summary>
Public Class PdfExportNote
    Public Property PageIndex As Integer
    Public Property ObjectId As Guid

    ' Rect box in PDF points.
    Public Property PdfX As Single
    Public Property PdfY As Single
    Public Property PdfWidth As Single
    Public Property PdfHeight As Single

    ' Optional arrow-target point, same coordinate system.
    Public Property TargetPdfX As Single
    Public Property TargetPdfY As Single

    ' Content
    Public Property Title As String
    Public Property Text As String

    ' Options
    Public Property AutoSizeToText As Boolean = True

    ' ---- Arrow style (PDF points) ----
    Public Property ArrowLineWidth As Single = 2.0
    Public Property ArrowHeadLength As Single = 10.0
    Public Property ArrowHeadWidth As Single = 5.0
    Public Property ArrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow

    ' ---- Typography ----
    Public Property FontSize As Single = 9.0
    ''' <summary>
    ''' Rotation is a whole number of degrees here, while stamps carry fractional degrees.
    ''' </summary>
    Public Property Rotation As Integer = 0
    Public Property Padding As Single = 6.0

    ' ---- Colors ----
    Public Property BackgroundColor As Color = Color.FromArgb(255, 255, 180)
    Public Property ForeColor As Color = Color.Black
    Public Property BorderColor As Color = Color.FromArgb(180, 150, 0)
    Public Property ArrowColor As Color = Color.Red
End Class
