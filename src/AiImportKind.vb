''' <summary>
''' No explicit values, so reordering members changes their integers.
''' </summary>
Public Enum AiImportKind
    Students
    TrueFalse
    MultipleChoice
    Matching
    FillBlank
    Essay
    WordBank
End Enum
