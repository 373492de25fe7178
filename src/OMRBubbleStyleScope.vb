''' <summary>
''' Whether bubble style is general or custom; General, zero, is the default.
''' </summary>
Public Enum OMRBubbleStyleScope
    General = 0
    Custom = 1
End Enum
