''' <summary>
''' Where column labels sit; Top is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleColumnLabelPosition
    Top = 0
    Bottom = 1
End Enum
