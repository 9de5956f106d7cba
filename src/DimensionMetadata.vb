''' <summary>
''' Holds a plain-value copy of a DimensionObject's endpoints, offset, orientation, text and
''' styling, with the color kept as an ARGB integer. FromObject fills it from an object and puts
''' defaults in place of null strings. ApplyTo writes the values back, clamping each into a usable
''' range, and then calls UpdateBounds. Id is copied out but never written back, so the target keeps
''' its own identity, and Version is not read by either method.
''' </summary>
Public Class DimensionMetadata
    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property P1X As Single
    Public Property P1Y As Single
    Public Property P2X As Single
    Public Property P2Y As Single
    Public Property Offset As Single = 20.0F
    Public Property Orientation As String = "Aligned"
    Public Property Text As String = ""
    Public Property Description As String = ""
    Public Property TextBelow As Boolean = False
    ''' <summary>
    ''' Stored as an integer so the color survives as a plain number; ApplyTo turns it back with
    ''' Color.FromArgb.
    ''' </summary>
    Public Property LineColor As Integer = Color.Black.ToArgb()
    Public Property LineWidth As Single = 0.75F
    Public Property ArrowLength As Single = 8.0F
    Public Property ArrowWidth As Single = 3.0F
    Public Property FontSize As Single = 10.0F
    Public Property ExtensionGap As Single = 2.0F
    Public Property ExtensionOverrun As Single = 3.0F
    Public Property ScaleFactor As Single = 1.0F
    Public Property Unit As String = "mm"
    Public Property Decimals As Integer = 0

    Public Shared Function FromObject(d As DimensionObject) As DimensionMetadata
        Return New DimensionMetadata With {
            .Id = d.Id, .P1X = d.P1X, .P1Y = d.P1Y, .P2X = d.P2X, .P2Y = d.P2Y,
            .Offset = d.Offset, .Orientation = If(d.Orientation, "Aligned"), .Text = If(d.Text, ""), .Description = If(d.Description, ""),
            .TextBelow = d.TextBelow, .LineColor = d.LineColor.ToArgb(),
            .LineWidth = d.LineWidth, .ArrowLength = d.ArrowLength, .ArrowWidth = d.ArrowWidth,
            .FontSize = d.FontSize, .ExtensionGap = d.ExtensionGap, .ExtensionOverrun = d.ExtensionOverrun,
            .ScaleFactor = d.ScaleFactor, .Unit = If(d.Unit, "mm"), .Decimals = d.Decimals
        }
    End Function

    Public Sub ApplyTo(d As DimensionObject)
        d.P1X = Me.P1X : d.P1Y = Me.P1Y : d.P2X = Me.P2X : d.P2Y = Me.P2Y
        d.Offset = Me.Offset
        ' Any other value, including null or a different casing such as "horizontal", falls to
        ' "Aligned".
        Select Case Me.Orientation
            Case "Horizontal", "Vertical" : d.Orientation = Me.Orientation
            Case Else : d.Orientation = "Aligned"
        End Select
        d.Text = If(Me.Text, "") : d.Description = If(Me.Description, "") : d.TextBelow = Me.TextBelow
        d.LineColor = Color.FromArgb(Me.LineColor)
        ' The width never drops below 0.1, so a stored 0 becomes 0.1.
        d.LineWidth = Math.Max(0.1F, Me.LineWidth)
        d.ArrowLength = Math.Max(0.0F, Me.ArrowLength)
        d.ArrowWidth = Math.Max(0.0F, Me.ArrowWidth)
        d.FontSize = Math.Max(1.0F, Me.FontSize)
        d.ExtensionGap = Math.Max(0.0F, Me.ExtensionGap)
        d.ExtensionOverrun = Math.Max(0.0F, Me.ExtensionOverrun)
        ' Zero or negative factors would give meaningless scaling, so for example -2 becomes 1.
        d.ScaleFactor = If(Me.ScaleFactor > 0.0F, Me.ScaleFactor, 1.0F)
        d.Unit = If(String.IsNullOrWhiteSpace(Me.Unit), "mm", Me.Unit)
        ' The value is clamped to 0–4, so 7 becomes 4 and -1 becomes 0.
        d.Decimals = Math.Max(0, Math.Min(4, Me.Decimals))
        ' This runs last so the bounds reflect the final endpoints and offset.
        d.UpdateBounds()
    End Sub
End Class
