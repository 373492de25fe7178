''' <summary>
''' Column label placement for presets; AboveGrid is zero, so it is the default.
''' </summary>
Public Enum OMRBubblePresetColumnLabelPlacement
    AboveGrid = 0
    InsideBubble = 1
    None = 2
End Enum
