''' <summary>
''' Side for row labels; Left is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleRowLabelPosition
    Left = 0
    Right = 1
End Enum
