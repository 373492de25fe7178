''' <summary>
''' Plain data holders for exam reporting: an exam entry with its own display text, summary totals
''' for one exam, and result counts for each question. Only ReportExamItem has behaviour. It builds
''' its display text from its title, code and id.
''' </summary>
Public NotInheritable Class ReportExamItem
    Public Property ExamId As Long
    Public Property Title As String = String.Empty
    Public Property Code As String = String.Empty
    Public Property GradeName As String = String.Empty
    Public Property ExamDate As String = String.Empty
    Public Property ExamType As String = String.Empty

    ''' <summary>
    ''' Picks the best label on offer. For example, Title "Midterm" with Code "M1" gives "Midterm
    ''' (M1)", and a blank title with ExamId 42 gives "Exam 42".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' If() covers a property set to Nothing despite its empty-string default, so Trim never
        ' runs on null.
        Dim titleText = If(Me.Title, String.Empty).Trim()
        Dim codeText = If(Me.Code, String.Empty).Trim()
        If titleText.Length > 0 AndAlso codeText.Length > 0 Then Return titleText + " (" + codeText + ")"
        ' A code without a title is never shown; that case falls through to the id label.
        If titleText.Length > 0 Then Return titleText
        ' Invariant culture keeps the id digits free of locale-specific formatting.
        Return "Exam " + Me.ExamId.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>
''' Totals and scores for one exam, keyed by ExamId. Nothing in this class computes or checks them
''' against each other.
''' </summary>
Public NotInheritable Class ExamReportSummary
    Public Property ExamId As Long
    Public Property QuestionCount As Long
    Public Property SheetCount As Long
    Public Property ResultCount As Long
    Public Property AverageScore As Double
    Public Property HighestScore As Double
    Public Property LowestScore As Double
    Public Property AveragePercentage As Double
    Public Property PassedCount As Long
    Public Property PassRate As Double
    Public Property ReviewResultCount As Long
    Public Property CorrectCount As Long
    Public Property IncorrectCount As Long
    Public Property BlankCount As Long
    Public Property MultipleMarkCount As Long
    Public Property ReviewCount As Long
End Class

''' <summary>
''' One row per question. CorrectRate and AverageConfidence are stored as given and are not derived
''' here from the counts.
''' </summary>
Public NotInheritable Class QuestionReportRow
    Public Property QuestionId As Long
    Public Property QuestionNumber As Integer
    Public Property QuestionText As String = String.Empty
    Public Property MaximumScore As Double
    Public Property ResponseCount As Long
    Public Property CorrectCount As Long
    Public Property IncorrectCount As Long
    Public Property BlankCount As Long
    Public Property MultipleMarkCount As Long
    Public Property ReviewCount As Long
    Public Property AverageConfidence As Double
    Public Property CorrectRate As Double
End Class
