''' <summary>
''' Horizontal ordering choice; LeftToRight is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleHorizontalDirection
    LeftToRight = 0
    RightToLeft = 1
End Enum
