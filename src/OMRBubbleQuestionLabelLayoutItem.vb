''' <summary>
''' Plain data record for a question label's box in millimetres, holding a list of string ids beside
''' it.
''' </summary>
Public Class OMRBubbleQuestionLabelLayoutItem
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "QuestionLabel"

    Public Property ParentGridId As String = String.Empty
    Public Property QuestionOrder As Integer = 1
    Public Property QuestionType As String = "TrueFalse"
    Public Property ParagraphOrder As Integer = 1

    ''' <summary>
    ''' Each instance gets its own empty list, so it starts non-null and is never shared.
    ''' </summary>
    Public Property BubbleIds As New List(Of String)

    Public Property LeftMm As Double
    Public Property TopMm As Double
    Public Property WidthMm As Double
    Public Property HeightMm As Double
End Class
