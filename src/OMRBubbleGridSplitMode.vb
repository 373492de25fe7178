''' <summary>
''' How a grid is split; None is zero, so unset values mean no split.
''' </summary>
Public Enum OMRBubbleGridSplitMode
    None = 0
    BySectionCount = 1
    ByRowsPerSection = 2
End Enum
