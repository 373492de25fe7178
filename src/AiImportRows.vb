''' <summary>
''' Plain data holders whose properties start as empty strings or new empty lists, so a fresh row
''' has no null text or list. AiStructuredQuestionRow can carry options, pairs and words at once.
''' AiChoiceOption and AiMatchingPair are its element types, and AiContentConstraints holds the
''' shared entry cap.
''' </summary>
Public Class AiStudentRow
    Public Property Name As String = String.Empty
End Class

Public Class AiTrueFalseRow
    Public Property QuestionText As String = String.Empty
    ''' <summary>
    ''' Nullable, so Nothing stands for an answer that was never given, apart from True or False.
    ''' </summary>
    Public Property CorrectAnswer As Boolean?
End Class

Public Class AiStructuredQuestionRow
    Public Property QuestionText As String = String.Empty
    Public Property Options As New List(Of AiChoiceOption)()
    Public Property Pairs As New List(Of AiMatchingPair)()
    Public Property CorrectAnswer As String = String.Empty
    Public Property ModelAnswer As String = String.Empty
    Public Property MaxScore As Integer
    Public Property Words As New List(Of String)()
End Class

Public Class AiChoiceOption
    Public Property Code As String = String.Empty
    Public Property Text As String = String.Empty
End Class

Public Class AiMatchingPair
    Public Property Left As String = String.Empty
    Public Property Right As String = String.Empty
End Class

''' <summary>
''' The same 30-entry limit that FormAIImportWizard.ParseStructuredQuestion puts on options and pairs.
''' </summary>
Public NotInheritable Class AiContentConstraints
    Public Const MaxOptions As Integer = 30
End Class
