''' <summary>
''' Maps each import kind to its JSON name by array position, and back again. JsonNames must stay in
''' the enum's declaration order: MultipleChoice is 2, so it maps to "multiple_choice".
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

''' <summary>
''' The dataType names written by FormAIImportWizard (DataTypeName) and read by AiJsonParser.
''' </summary>
Public Module AiImportKinds
    Private ReadOnly JsonNames As String() = {"students", "true_false", "multiple_choice", "matching", "fill_blank", "essay", "word_bank"}

    <Runtime.CompilerServices.Extension>
    Public Function JsonValue(kind As AiImportKind) As String
        Return JsonNames(CInt(kind))
    End Function

    Public Function TryFromJsonValue(value As String, ByRef kind As AiImportKind) As Boolean
        Dim index = Array.IndexOf(JsonNames, value)
        ' The match is exact and case-sensitive. On failure, kind keeps whatever value it had
        ' before the call.
        If index < 0 Then Return False
        kind = CType(index, AiImportKind)
        Return True
    End Function
End Module
