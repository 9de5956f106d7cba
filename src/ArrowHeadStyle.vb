''' <summary>Determines how the tip of an arrow is drawn.</summary>
Public Enum ArrowHeadStyle
    ''' <summary>
    ''' ClosedArrow is member zero, so an unset ArrowHeadStyle field means ClosedArrow.
    ''' </summary>
    ClosedArrow
    OpenArrow
End Enum
