''' <summary>
''' Vertical ordering choice; TopToBottom is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleVerticalDirection
    TopToBottom = 0
    BottomToTop = 1
End Enum
