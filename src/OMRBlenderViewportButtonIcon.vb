''' <summary>
''' Four viewport button icons, each pinned to an explicit integer from zero.
''' </summary>
Public Enum OMRBlenderViewportButtonIcon
    Zoom = 0
    Pan = 1
    Camera = 2
    Grid = 3
End Enum
