''' <summary>
''' Names the kinds of snap, with None as zero, the default when unset.
''' </summary>
Public Enum SnapKind
    None
    Endpoint
    Intersection
    Midpoint
    OnLine
    Center
End Enum
