''' <summary>
''' Carries one parsed AI JSON import: its kind, school, grade and class labels, and three row
''' lists, of which the parser fills only the list for the kind.
''' </summary>
Public NotInheritable Class AiImportPayload
    Public Property Kind As AiImportKind
    Public Property SchoolName As String = String.Empty
    Public Property GradeName As String = String.Empty
    Public Property ClassSection As String = String.Empty
    Public Property Students As New List(Of AiStudentRow)()
    Public Property TrueFalseQuestions As New List(Of AiTrueFalseRow)()
    Public Property StructuredQuestions As New List(Of AiStructuredQuestionRow)()
End Class
