''' <summary>
''' Friend-scoped line move constraint; None is zero, so it is the default.
''' </summary>
Friend Enum OMRDrawingLayerLineMoveMode
    None = 0
    Free = 1
    HorizontalOnly = 2
    VerticalOnly = 3
End Enum
