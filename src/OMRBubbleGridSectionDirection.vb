''' <summary>
''' Grid section direction choice; Horizontal, value zero, is the default.
''' </summary>
Public Enum OMRBubbleGridSectionDirection
    Horizontal = 0
    Vertical = 1
End Enum
