''' <summary>
''' Stores a page's drawing scale in PDF points per unit as an editor object, plus a versioned
''' metadata record that holds the same values.
''' </summary>
Public Class PageScaleObject
    Inherits EditorObject
    Public Property ScaleFactor As Single = 1.0F
    ' punti PDF per unità
    Public Property Unit As String = "mm"
    ' "mm", "cm", "m", "in", "pt"

    Public Function Clone() As PageScaleObject
        ' Copies only these four values.
        Return New PageScaleObject With {.Id = Id, .PageIndex = PageIndex, .ScaleFactor = ScaleFactor, .Unit = Unit}
    End Function
End Class

Public Class PageScaleMetadata
    Public Property Version As Integer = 1
    Public Property Id As Guid
    Public Property ScaleFactor As Single = 1.0F
    Public Property Unit As String = "mm"
End Class
