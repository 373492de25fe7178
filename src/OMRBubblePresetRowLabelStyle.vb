''' <summary>
''' Preset row label format; note that None is four, not the zero default.
''' </summary>
Public Enum OMRBubblePresetRowLabelStyle
    Plain = 0
    Parentheses = 1
    Brackets = 2
    NumberDot = 3
    None = 4
End Enum
