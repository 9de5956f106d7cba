Public Module MeasureUnits
    Public ReadOnly AllUnits As String() = {"mm", "cm", "m", "in", "pt"}
    ''' <summary>
    ''' Converte punti in unità (in scala di pagina).
    ''' </summary>
    Public Function PointsToUnit(unitName As String, scaleFactor As Single) As Double
        ' Clamps zero or negative scales to 1e-6 so the result always stays positive.
        Dim s As Double = Math.Max(0.000001, scaleFactor)
        Select Case unitName
            Case "cm" : Return 0.035277777777777776 * s
            Case "m" : Return 0.00035277777777777776 * s
            Case "in" : Return 0.013888888888888888 * s
            Case "pt" : Return s
            ' Any other name, including "mm" and unknown units, is converted as millimetres: 25.4
            ' / 72 per point.
            Case Else : Return 0.35277777777777775 * s
        End Select
    End Function
    ''' <summary>
    ''' Dato una lunghezza in punti (lengthPoints) e una realValue nell'unità
    ''' indicata (i.sep. mm, cm, m, in, pt), calcola lo ScaleFactor (pts per unità).
    ''' </summary>
    Public Function ScaleFor(lengthPoints As Double, realValue As Double, unitName As String) As Single
        ' A near-zero length or a non-positive real value returns a neutral scale of 1.
        If lengthPoints <= 0.0001 OrElse realValue <= 0 Then Return 1.0F
        Dim unitPerPoint As Double = PointsToUnit(unitName, 1.0F)
        ' Example: a 100 pt segment given as 50 mm gives 50 / (100 × 0.35278) ≈ 1.417.
        Return CSng(realValue / (lengthPoints * unitPerPoint))
    End Function
End Module
