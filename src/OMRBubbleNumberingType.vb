''' <summary>
''' Numbering alphabet choice with fixed values; NumericZeroToNine is the zero default.
''' </summary>
Public Enum OMRBubbleNumberingType
    NumericZeroToNine = 0
    NumericOneToN = 1
    UppercaseAtoZ = 2
    LowercaseAtoZ = 3
    ArabicIndicZeroToNine = 4
    Custom = 5
End Enum
