''' <summary>
''' Page region and marker dictionary choices, each with explicit, fixed integer values.
''' </summary>
Public Enum OMRActivePageRegion
    FullPage = 0
    UpperHalf = 1
    LowerHalf = 2
End Enum

Public Enum OMRArucoDictionary
    DICT_4X4_50 = 0
End Enum
