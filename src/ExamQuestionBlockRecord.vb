''' <summary>
''' Carries one question block of an exam sheet version: its layout on the page in millimetres and
''' its JSON definition. A new instance is one four-option MultipleChoice question numbered 1, in a
''' 1 by 1 mm box at 0,0, with "{}" as its definition. VersionName and BlockTitle start as Nothing.
''' </summary>
Public Class ExamQuestionBlockRecord
    Public Property QuestionBlockID As Integer
    Public Property QuestionBlockUID As String = String.Empty
    Public Property ExamSheetVersionID As Integer
    Public Property SubjectName As String = String.Empty
    Public Property ExamTitle As String = String.Empty
    Public Property VersionNumber As Integer
    Public Property VersionName As String
    Public Property BlockOrder As Integer = 1
    Public Property BlockTitle As String
    Public Property QuestionType As String = "MultipleChoice"
    Public Property StartQuestionNumber As Integer = 1
    Public Property QuestionCount As Integer = 1
    Public Property OptionCount As Integer = 4
    Public Property ItemsPerColumn As Integer = 1
    Public Property PositionXmm As Double
    Public Property PositionYmm As Double
    Public Property WidthMm As Double = 1.0R
    Public Property HeightMm As Double = 1.0R
    Public Property BlockDefinitionJson As String = "{}"
    Public Property CreatedAt As String = String.Empty
    Public Property UpdatedAt As String = String.Empty
End Class
