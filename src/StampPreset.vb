''' <summary>
''' Fixed catalog of stamp presets: canonical text plus the color applied
''' when the preset is picked.
''' </summary>
Public Class StampPreset
    Public Property Text As String
    Public Property StampColor As Color

    Public Sub New(ByVal text As String, ByVal stampColor As Color)
        Me.Text = text
        Me.StampColor = stampColor
    End Sub

    ''' <summary>
    ''' Each read builds a new list of new presets, so a caller that changes the list or one of its
    ''' items never affects the next read.
    ''' </summary>
    Public Shared ReadOnly Property All As List(Of StampPreset)
        Get
            ' Green equals the default StampColor of StampObject and PdfExportStamp, so picking
            ' APPROVED keeps a new stamp's default text and color.
            Dim green As Color = System.Drawing.Color.FromArgb(0, 140, 60)
            Dim red As Color = System.Drawing.Color.FromArgb(200, 30, 30)
            Dim blue As Color = System.Drawing.Color.FromArgb(20, 80, 190)
            ' Fourteen entries, each pairing a distinct text with one of the three colors above.
            Return New List(Of StampPreset)() From {
                New StampPreset("APPROVED", green),
                New StampPreset("NOT APPROVED", red),
                New StampPreset("REVIEWED", blue),
                New StampPreset("FOR COMMENT", blue),
                New StampPreset("DRAFT", blue),
                New StampPreset("FINAL", green),
                New StampPreset("COMPLETED", green),
                New StampPreset("REJECTED", red),
                New StampPreset("CONFIDENTIAL", red),
                New StampPreset("VOID", red),
                New StampPreset("GOEDGEKEURD", green),
                New StampPreset("AFGEKEURD", red),
                New StampPreset("GEZIEN", blue),
                New StampPreset("CONCEPT", blue)
            }
        End Get
    End Property
End Class
