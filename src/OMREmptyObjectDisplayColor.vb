''' <summary>
''' Friend-scoped display colour choices, numbered zero to five in declared order.
''' </summary>
Friend Enum OMREmptyObjectDisplayColor
    Blue = 0
    Green = 1
    Gold = 2
    Orange = 3
    Pink = 4
    Purple = 5
End Enum
