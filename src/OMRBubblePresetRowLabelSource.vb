''' <summary>
''' Source of preset row labels; CustomText is zero, so it is the default.
''' </summary>
Public Enum OMRBubblePresetRowLabelSource
    CustomText = 0
    QuestionRanges = 1
End Enum
