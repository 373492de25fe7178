''' <summary>
''' Data holder describing a question's bubble grid: its key, type code, group order, row count,
''' option labels and replaced auto-generation keys.
''' </summary>
Public NotInheritable Class OMRQuestionBubbleGridRequirement

    Public Property Key As String = String.Empty
    Public Property QuestionTypeCode As String = String.Empty
    Public Property GroupOrder As Integer = 1
    Public Property RowCount As Integer = 1
    Public Property OptionLabels As New List(Of String)()
    Public Property SupersededAutoGenerationKeys As New List(Of String)()

End Class
