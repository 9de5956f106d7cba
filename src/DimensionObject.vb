' Models a measurement line between two points, deriving its length, unit-converted value, display
' text and drawn shape from those points plus style settings. DimensionObject holds the points, a
' signed offset, an orientation and style values, and computes length, direction and text from
' them. DimensionGeometry.Calculate turns an object into every drawn point, the text placement and
' a bounding rectangle. UpdateBounds copies that rectangle into the inherited X, Y, Width and
' Height, so callers must run it after changing points or style; CopyFrom does this itself. Clone
' keeps Id and PageIndex, so a copy keeps the original's identity.
Imports System.Globalization

' Dimensioning (measurement line): a line between two measurement points with
' arrowheads, a measured (rendered) value, and extension lines pointing to
' the measured points. All values are computed from the points so it stays
' purely vector-based and resolution independent.
Public Class DimensionObject
    Inherits EditorObject

    ' Measured points (P1, P2); Offset is how far the dimension line is
    ' shifted from the points along the normal vector.
    Public Property P1X As Single
    Public Property P1Y As Single
    Public Property P2X As Single
    Public Property P2Y As Single
    ''' <summary>
    ''' Offset is in page points and signed, and its sign selects the side of the measured line
    ''' through the perpendicular (-dir.Y, dir.X); since Y grows downward, positive moves down for a
    ''' left-to-right horizontal line.
    ''' </summary>
    Public Property Offset As Single = 20

    ' Support also special dimensions as vertical and horizontal
    Public Const OrientationAligned As String = "Aligned"
    Public Const OrientationHorizontal As String = "Horizontal"
    Public Const OrientationVertical As String = "Vertical"
    ''' <summary>
    ''' Only the two special names change behaviour; any other string, including an unknown one, is
    ''' treated as aligned by the Case Else branches.
    ''' </summary>
    Public Property Orientation As String = OrientationAligned

    ' Text override shown instead of the measured value (measured value when
    ' left empty). Description is an optional remark, not rendered with
    ' dimension text.
    Public Property Text As String = ""
    Public Property Description As String = ""

    ' Style
    Public Property TextBelow As Boolean = False
    Public Property LineColor As Color = Color.Black
    Public Property LineWidth As Single = 0.75F
    Public Property ArrowLength As Single = 8
    Public Property ArrowWidth As Single = 3
    Public Property FontSize As Single = 10
    Public Property ExtensionGap As Single = 2
    ''' <summary>
    ''' ExtensionGap is the space left between a measured point and its extension line (capped at
    ''' the offset in Calculate); ExtensionOverrun is how far the extension line runs past the
    ''' dimension line.
    ''' </summary>
    Public Property ExtensionOverrun As Single = 3

    ' Virtual measurement: page points -> millimeters
    Public Property ScaleFactor As Single = 1
    Public Property Unit As String = "mm"
    ''' <summary>
    ''' Decimals is clamped to 0 through 4 when formatting.
    ''' </summary>
    Public Property Decimals As Integer = 0

    ' Measured points distance in page points
    Public ReadOnly Property LengthPoints As Single
        Get
            ' For P1 (0,0) and P2 (30,40), Horizontal yields 30, Vertical 40 and Aligned 50.
            Select Case Orientation
                Case OrientationHorizontal : Return Math.Abs(P2X - P1X)
                Case OrientationVertical : Return Math.Abs(P2Y - P1Y)
                Case Else : Return CSng(Math.Sqrt((P2X - P1X) ^ 2 + (P2Y - P1Y) ^ 2))
            End Select
        End Get
    End Property

    ' Unit vector from P1 to P2 (horizontal or vertical orientation if configured)
    Public Function Direction() As PointF
        Select Case Orientation
            ' For the axis-locked orientations only the sign of the difference matters, and equal
            ' coordinates point in the positive direction.
            Case OrientationHorizontal : Return New PointF(If(P2X >= P1X, 1.0F, -1.0F), 0)
            Case OrientationVertical : Return New PointF(0, If(P2Y >= P1Y, 1.0F, -1.0F))
            Case Else
                Dim dx As Double = P2X - P1X
                Dim dy As Double = P2Y - P1Y
                Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
                ' Coincident points fall back to the X axis, which avoids dividing by a zero
                ' length.
                If length < 0.0001 Then Return New PointF(1, 0)
                Return New PointF(CSng(dx / length), CSng(dy / length))
        End Select
    End Function

    ' Distance of a point from measured points line (allows dynamic dimension offset dragging)
    Public Function OffsetForPoint(p As PointF) As Single
        Dim dir As PointF = Direction()
        ' perpendicular signed distance from the measured point line:
        Return (p.X - P1X) * (-dir.Y) + (p.Y - P1Y) * dir.X
    End Function

    ' Distance value with a scale and display unit
    Public Function MeasuredValue() As Double
        ' Page points become millimeters through 72 points per inch and 25.4 mm per inch, e.g. 72
        ' points at scale 1 gives 25.4 mm and at scale 2 gives 50.8. The scale is floored so that
        ' zero or negative values cannot give zero or negative lengths.
        Dim mm As Double = (LengthPoints * 25.4 / 72.0) * Math.Max(0.000001F, ScaleFactor)
        Select Case Unit
            Case "cm" : Return mm / 10.0
            Case "m" : Return mm / 1000.0
            Case "in" : Return mm / 25.4
            ' "pt" skips the millimeter step and returns the scaled point length; any other unit,
            ' including an empty one, returns millimeters.
            Case "pt" : Return LengthPoints * Math.Max(0.000001F, ScaleFactor)
            Case Else : Return mm
        End Select
    End Function
    Public Function MeasuredText() As String
        Dim value As Double = MeasuredValue()
        ' For example, Decimals 7 gives "F4" and -1 gives "F0". The format string is built
        ' invariantly, while the digits use the current culture's decimal separator.
        Dim decimalPlaces As Integer = Math.Max(0, Math.Min(4, Decimals))
        Dim formatted As String = value.ToString("F" & decimalPlaces.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        ' With an empty or null Unit the plain number is returned, e.g. "25"; otherwise a space
        ' and the unit follow, e.g. "25 mm".
        If String.IsNullOrEmpty(Unit) Then Return formatted
        Return formatted & " " & Unit
    End Function

    ' Text shown on the dimension (override text, "<>" stands for the measured value)
    Public Function DisplayText() As String
        ' Whitespace-only text counts as no override. Otherwise every "<>" is replaced, e.g. "L =
        ' <>" becomes "L = 25 mm".
        If String.IsNullOrWhiteSpace(Text) Then Return MeasuredText()
        Return Text.Replace("<>", MeasuredText())
    End Function

    ' Copies the style only (not the points, text or orientation).
    Public Sub CopyStyleFrom(source As DimensionObject)
        ' Bounds are not refreshed here even though arrow size, font size and line width change
        ' the geometry; CopyFrom calls UpdateBounds afterwards.
        TextBelow = source.TextBelow
        LineColor = source.LineColor
        LineWidth = source.LineWidth
        ArrowLength = source.ArrowLength
        ArrowWidth = source.ArrowWidth
        FontSize = source.FontSize
        ExtensionGap = source.ExtensionGap
        ExtensionOverrun = source.ExtensionOverrun
        ScaleFactor = source.ScaleFactor
        Unit = source.Unit
        Decimals = source.Decimals
    End Sub
    Public Sub CopyFrom(source As DimensionObject)
        P1X = source.P1X
        P1Y = source.P1Y
        P2X = source.P2X
        P2Y = source.P2Y
        Offset = source.Offset
        ' A null orientation from the source becomes Aligned, so the copy always holds a valid
        ' value.
        Orientation = If(source.Orientation, OrientationAligned)
        Text = source.Text
        Description = source.Description
        CopyStyleFrom(source)
        ' Bounds are recomputed only after every field is copied, so the inherited rectangle
        ' matches the copied geometry.
        UpdateBounds()
    End Sub
    Public Function Clone() As DimensionObject
        ' Only PageIndex and Id are taken from the base object here; X, Y, Width and Height come
        ' from UpdateBounds inside CopyFrom.
        Dim result As New DimensionObject With {
            .PageIndex = PageIndex,
            .Id = Id}
        result.CopyFrom(Me)
        Return result
    End Function

    Public Function GetRectangle() As RectangleF
        ' Each call runs the full geometry calculation, including measuring the display text.
        Return DimensionGeometry.Calculate(Me).Bounds
    End Function
    Public Sub UpdateBounds()
        Dim bounds As RectangleF = GetRectangle()
        X = bounds.X
        Y = bounds.Y
        Width = bounds.Width
        Height = bounds.Height
    End Sub

End Class

' Geometry of a dimension line, computed from its points. Shared by drawing,
' hit testing and bounds. Coordinates are in page space (Y downwards).
Public Class DimensionGeometry
    ''' <summary>
    ''' Ext lines run from near each measured point to just past the dimension line. D1 and D2 are
    ''' the ends of the dimension line, and Q2 is P2 projected onto the axis through P1. Each arrow
    ''' is a triangle given tip first.
    ''' </summary>
    Public Ext1Start, Ext1End, Ext2Start, Ext2End As PointF
    Public HasExtensions As Boolean
    Public D1, D2, Q2 As PointF
    Public Arrow1, Arrow2 As PointF()
    Public TextCenter As PointF
    Public TextAngle As Single
    Public TextUp As PointF
    Public TextWidth, TextHeight As Single
    Public Bounds As RectangleF

    Public Shared Function Calculate(d As DimensionObject) As DimensionGeometry
        Dim result As New DimensionGeometry

        Dim axis As PointF = d.Direction()
        Dim ax As Double = axis.X
        Dim ay As Double = axis.Y

        Dim perpX As Double = -ay
        Dim perpY As Double = ax

        ' extend is the distance from P1 to P2 measured along the axis, e.g. |dx| for Horizontal.
        ' A near-zero value is floored so the arrow sizing below works with a positive length.
        Dim extend As Double = (d.P2X - d.P1X) * ax + (d.P2Y - d.P1Y) * ay
        If Math.Abs(extend) < 0.0001 Then extend = 0.0001

        Dim offset1 As Double = d.Offset
        ' Offset2 removes P2's perpendicular displacement from P1, so D1 and D2 lie on one line.
        ' For example, Horizontal with P1 (0,0), P2 (100,30) and Offset 20 gives offset2 -10, D1
        ' (0,20) and D2 (100,20). For Aligned that displacement is zero and both offsets are
        ' equal.
        Dim offset2 As Double = d.Offset - ((d.P2X - d.P1X) * perpX + (d.P2Y - d.P1Y) * perpY)

        result.D1 = New PointF(CSng(d.P1X + perpX * offset1), CSng(d.P1Y + perpY * offset1))
        result.D2 = New PointF(CSng(d.P2X + perpX * offset2), CSng(d.P2Y + perpY * offset2))

        result.Q2 = New PointF(CSng(d.P1X + ax * extend), CSng(d.P1Y + ay * extend))

        ' Extension lines exist only when some offset exceeds the gap, e.g. Offset 1 with gap 2 on
        ' an aligned dimension draws none.
        result.HasExtensions = Math.Abs(offset1) > d.ExtensionGap + 0.01 OrElse Math.Abs(offset2) > d.ExtensionGap + 0.01

        ' The gap is capped at the offset so an extension line never starts beyond the dimension
        ' line, and it takes the offset's sign, e.g. offset -10 with gap 2 gives -2.
        Dim gap1 As Double = Math.Min(Math.Abs(offset1), d.ExtensionGap) * If(offset1 >= 0, 1, -1)
        Dim gap2 As Double = Math.Min(Math.Abs(offset2), d.ExtensionGap) * If(offset2 >= 0, 1, -1)
        ' Each extension line overruns toward the side of its own offset.
        Dim overrun As Double = d.ExtensionOverrun * If(offset1 >= 0, 1, -1)
        Dim overrun2 As Double = d.ExtensionOverrun * If(offset2 >= 0, 1, -1)

        result.Ext1Start = New PointF(CSng(d.P1X + perpX * gap1), CSng(d.P1Y + perpY * gap1))
        result.Ext1End = New PointF(CSng(result.D1.X + perpX * overrun), CSng(result.D1.Y + perpY * overrun))
        result.Ext2Start = New PointF(CSng(d.P2X + perpX * gap2), CSng(d.P2Y + perpY * gap2))
        result.Ext2End = New PointF(CSng(result.D2.X + perpX * overrun2), CSng(result.D2.Y + perpY * overrun2))

        ' Flipping the axis together with extend keeps the product unchanged, so the arrows below
        ' always point outward from the middle.
        If extend < 0 Then
            ax = -ax
            ay = -ay
            extend = -extend
        End If
        ' Arrows are capped at half the line length so the two heads cannot cross, e.g. extend 10
        ' with ArrowLength 8 gives 5.
        Dim signedArrowLength As Double = Math.Min(d.ArrowLength, extend / 2)
        ' ArrowWidth is used as a half-width, so the base of each head spans twice that value.
        Dim arrowHalfWidth As Double = d.ArrowWidth

        result.Arrow1 = {
            result.D1,
            New PointF(CSng(result.D1.X + ax * signedArrowLength + perpX * arrowHalfWidth), CSng(result.D1.Y + ay * signedArrowLength + perpY * arrowHalfWidth)),
            New PointF(CSng(result.D1.X + ax * signedArrowLength - perpX * arrowHalfWidth), CSng(result.D1.Y + ay * signedArrowLength - perpY * arrowHalfWidth))
        }
        result.Arrow2 = {
            result.D2,
            New PointF(CSng(result.D2.X - ax * signedArrowLength + perpX * arrowHalfWidth), CSng(result.D2.Y - ay * signedArrowLength + perpY * arrowHalfWidth)),
            New PointF(CSng(result.D2.X - ax * signedArrowLength - perpX * arrowHalfWidth), CSng(result.D2.Y - ay * signedArrowLength - perpY * arrowHalfWidth))
        }

        ' The angle is folded into (-90, 90] so the text never reads upside down, e.g. an axis
        ' pointing left (180 degrees) becomes 0.
        Dim arrowAngle As Double = Math.Atan2(ay, ax) * 180.0 / Math.PI
        If arrowAngle > 90 Then arrowAngle -= 180
        If arrowAngle <= -90 Then arrowAngle += 180

        Dim rad As Double = arrowAngle * Math.PI / 180.0
        ' At angle 0 the up vector is (0,-1), which points up on the page because Y grows
        ' downward.
        Dim upX As Double = Math.Sin(rad)
        Dim upY As Double = -Math.Cos(rad)

        result.TextAngle = CSng(arrowAngle)
        result.TextUp = New PointF(CSng(upX), CSng(upY))

        Dim fontSize As Double = Math.Max(1.0F, d.FontSize)
        Dim displayText As String = d.DisplayText()
        ' Width is a rough estimate rather than a font measurement, e.g. "25 mm" at font size 10
        ' gives 5 × 10 × 0.56 = 28; empty text still counts as one character.
        result.TextWidth = CSng(Math.Max(1, displayText.Length) * fontSize * 0.56)
        result.TextHeight = CSng(fontSize)

        ' For font size 10 and line width 0.75, the text center sits 5 + 0.75 + 2.5 = 8.25 points
        ' from the line, and TextBelow moves it to the other side.
        Dim textOffset As Double = fontSize * 0.5 + d.LineWidth + fontSize * 0.25
        If d.TextBelow Then textOffset = -textOffset

        Dim midX As Double = (result.D1.X + result.D2.X) / 2.0
        Dim midY As Double = (result.D1.Y + result.D2.Y) / 2.0
        result.TextCenter = New PointF(CSng(midX + upX * textOffset), CSng(midY + upY * textOffset))

        ' Bounds: all points of the geometry plus the corners of the text box
        Dim boundsXs As New List(Of Single)
        Dim boundsYs As New List(Of Single)
        ' Extension starts lie between each measured point and its end of the dimension line, so
        ' the points listed here already cover them.
        For Each p As PointF In {
            New PointF(d.P1X, d.P1Y),
            New PointF(d.P2X, d.P2Y),
            result.Ext1End,
            result.Ext2End,
            result.D1,
            result.D2,
            result.Arrow1(1), result.Arrow1(2),
            result.Arrow2(1), result.Arrow2(2)
        }
            boundsXs.Add(p.X)
            boundsYs.Add(p.Y)
        Next

        ' The four corners of the rotated text box are built from the baseline direction (cos,
        ' sin) and the up vector, with one extra point of height as padding.
        Dim cosA As Double = Math.Cos(rad)
        Dim sinA As Double = Math.Sin(rad)
        Dim halfWidth As Double = result.TextWidth / 2.0
        Dim halfHeight As Double = result.TextHeight / 2.0 + 1
        For Each signX As Integer In {-1, 1}
            For Each signY As Integer In {-1, 1}
                boundsXs.Add(CSng(result.TextCenter.X + cosA * halfWidth * signX + upX * halfHeight * signY))
                boundsYs.Add(CSng(result.TextCenter.Y + sinA * halfWidth * signX + upY * halfHeight * signY))
            Next
        Next

        ' Inflating by the line width, and by at least 1, keeps the stroke thickness inside the
        ' bounds.
        Dim inflate As Single = Math.Max(1.0F, d.LineWidth)
        Dim left As Single = boundsXs.Min() - inflate
        Dim top As Single = boundsYs.Min() - inflate
        Dim right As Single = boundsXs.Max() + inflate
        Dim bottom As Single = boundsYs.Max() + inflate
        result.Bounds = RectangleF.FromLTRB(left, top, right, bottom)
        Return result
    End Function
End Class
