Partial Public Class StampObject : Inherits EditorObject
    Public Property StampText As String = "APPROVED"
    Public Property Subtitle As String = ""
    Public Property StampColor As Color = Color.FromArgb(0, 140, 60)
    Public Property ShowSubtitle As Boolean = True

    ''' <summary>
    ''' Subtitle actually rendered: empty when hidden.
    ''' </summary>
    Public ReadOnly Property VisibleSubtitle As String
        Get
            ' A Nothing subtitle yields an empty string, so callers never receive Nothing.
            Return If(ShowSubtitle, If(Subtitle, ""), "")
        End Get
    End Property

    Public Sub New()
        Me.Width = 150.0F
        Me.Height = 44.0F
        Me.Rotation = 0.0F   ' stamp opens axis-aligned
    End Sub

#Region "Rotated bounds"

    ''' <summary>
    ''' Axis-aligned bounds of the stamp rectangle rotated about its center.
    ''' At 0° this returns X/Y/Width/Height unchanged.
    ''' </summary>
    Public Function GetRotatedBounds() As System.Drawing.RectangleF
        Return RotatedBounds(X, Y, Width, Height, Rotation)
    End Function

    ''' <summary>
    ''' Shared rotated-bounds helper (degrees, center of rect fixed).
    ''' </summary>
    Public Shared Function RotatedBounds(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single,
                                         ByVal rotationDegrees As Single) As System.Drawing.RectangleF
        ' The center is fixed, so the bounds grow or shrink around it.
        Dim cx As Single = x + w / 2.0F
        Dim cy As Single = y + h / 2.0F
        Dim radians As Double = rotationDegrees * Math.PI / 180.0
        ' Taking absolute values keeps the size positive for negative angles and for angles past
        ' 90°.
        Dim cos As Double = Math.Abs(Math.Cos(radians))
        Dim sin As Double = Math.Abs(Math.Sin(radians))
        ' For a 150×44 stamp at 90° this gives 44×150. At 45° it gives about 137.2×137.2.
        Dim newWidth As Single = CSng(w * cos + h * sin)
        Dim newHeight As Single = CSng(w * sin + h * cos)
        Return New System.Drawing.RectangleF(cx - newWidth / 2.0F, cy - newHeight / 2.0F, newWidth, newHeight)
    End Function

#End Region

End Class
