''' <summary>
''' Declares sheet, document and component kinds with implicit values counting from 0, so reordering
''' members renumbers them.
''' </summary>
Public Enum OMRTemplateSheetType
    FullA4
    HalfA4
End Enum

Public Enum OMRTemplateDocumentType
    AnswerSheet
    QuestionPaper
End Enum

Public Enum OMRTemplateComponentType
    BubbleAnswerSheet
    QuestionPaper
    AnswerKeyMap
End Enum

Public Enum OMRPageProfile
    A4Full
    A4Half
End Enum
