''' <summary>
''' Order in which bubbles fill; AcrossThenDown is zero, so it is the default.
''' </summary>
Public Enum OMRBubbleFlowDirection
    AcrossThenDown = 0
    DownThenAcross = 1
End Enum
