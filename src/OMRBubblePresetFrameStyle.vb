''' <summary>
''' Preset frame choice; None, value zero, is the default.
''' </summary>
Public Enum OMRBubblePresetFrameStyle
    None = 0
    EachQuestionColumn = 1
End Enum
