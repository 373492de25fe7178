Public Class AiStudentRow
End Class

Public Class AiTrueFalseRow
End Class

Public Class AiStructuredQuestionRow
End Class
