''' <summary>
''' Docking choice with explicit values; None is zero, so it is the default.
''' </summary>
Public Enum OMREmptyChildDockMode
    None = 0
    Left = 1
    Right = 2
    Center = 3
    Top = 4
    Bottom = 5
    Fill = 6
End Enum
