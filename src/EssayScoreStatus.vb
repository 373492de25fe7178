''' <summary>
''' Status of an essay score; Valid is first, so it is the default value.
''' </summary>
Public Enum EssayScoreStatus
    Valid
    Unmarked
    MultipleMarks
    InvalidMaximum
End Enum
