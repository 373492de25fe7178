''' <summary>
''' Numbering restart choice; Sequential, value zero, is the default.
''' </summary>
Public Enum OMRBubbleNumberingMode
    Sequential = 0
    RepeatPerColumn = 1
    RepeatPerRow = 2
End Enum
