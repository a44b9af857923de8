''' <summary>
''' Names the available transformation modes, one being node dragging.
''' </summary>
Public Enum eTransformType
    nudge
    line
    rectangle
    nodeDrag
End Enum
