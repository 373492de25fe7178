''' <summary>
''' Holds one mobile grading result as settable properties with no logic; a new row's string fields
''' start empty rather than Nothing.
''' </summary>
Public NotInheritable Class MobileGradingResultInboxRow
    Public Property MobileResultId As Long
    Public Property ResultUid As String = String.Empty
    Public Property PackageId As String = String.Empty
    Public Property StudentId As String = String.Empty
    Public Property StudentName As String = String.Empty
    Public Property QrPayload As String = String.Empty
    Public Property TotalQuestions As Long
    Public Property CorrectCount As Long
    Public Property IncorrectCount As Long
    Public Property BlankCount As Long
    Public Property MultipleMarkCount As Long
    Public Property ReviewCount As Long
    Public Property MaximumScore As Double
    Public Property ObtainedScore As Double
    ''' <summary>
    ''' Nullable, unlike the other numbers, so a missing percentage stays Nothing instead of reading
    ''' as 0.
    ''' </summary>
    Public Property ScorePercentage As Double?
    ''' <summary>
    ''' Defaults to empty JSON array text, and RawResultJson to an empty object, so an unset row
    ''' still holds parseable JSON.
    ''' </summary>
    Public Property AnswersJson As String = "[]"
    Public Property RawResultJson As String = "{}"
    Public Property DeviceId As String = String.Empty
    Public Property AppVersion As String = String.Empty
    Public Property AlgorithmVersion As String = String.Empty
    Public Property ResultStatus As String = String.Empty
    ''' <summary>
    ''' Timestamps are plain text; this class imposes no format.
    ''' </summary>
    Public Property ReceivedAt As String = String.Empty
    Public Property UpdatedAt As String = String.Empty
End Class
