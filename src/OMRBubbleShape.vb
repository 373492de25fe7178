''' <summary>
''' Bubble outline shape; Circle is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleShape
    Circle = 0
    Square = 1
End Enum
