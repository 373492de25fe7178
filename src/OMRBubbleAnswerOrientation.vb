''' <summary>
''' Answer orientation choice; Horizontal is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleAnswerOrientation
    Horizontal = 0
    Vertical = 1
End Enum
