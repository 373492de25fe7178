''' <summary>
''' Event data naming the question whose answer changed and the option number now selected, both
''' fixed at construction.
''' </summary>
Public NotInheritable Class OMRAnswerSelectionChangedEventArgs
    Inherits EventArgs

    Public Sub New(questionNumber As Integer, selectedOptionNumber As Integer)
        Me.QuestionNumber = questionNumber
        Me.SelectedOptionNumber = selectedOptionNumber
    End Sub

    Public ReadOnly Property QuestionNumber As Integer

    Public ReadOnly Property SelectedOptionNumber As Integer

End Class
