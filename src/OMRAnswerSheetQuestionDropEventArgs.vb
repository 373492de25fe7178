' Bundles a question id, a screen point, an automation flag and an optional font size into event
' data that is fixed at construction and read back only through read-only properties.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing

Friend NotInheritable Class OMRAnswerSheetQuestionDropEventArgs
    Inherits EventArgs

    Public Sub New(questionId As Integer, screenPoint As Point, createAnswerAutomation As Boolean, Optional fontSizePt As Integer = 0)
        _QuestionId = questionId
        _ScreenPoint = screenPoint
        _CreateAnswerAutomation = createAnswerAutomation
        ' A font size of 0 means unset and stays 0; any other value is clamped to 8–20, so 5 or -3
        ' becomes 8 and 30 becomes 20.
        _FontSizePt = If(fontSizePt = 0, 0, Math.Max(8, Math.Min(20, fontSizePt)))
    End Sub

    Public ReadOnly Property QuestionId As Integer
        Get
            Return _QuestionId
        End Get
    End Property

    Public ReadOnly Property ScreenPoint As Point
        Get
            Return _ScreenPoint
        End Get
    End Property

    Public ReadOnly Property CreateAnswerAutomation As Boolean
        Get
            Return _CreateAnswerAutomation
        End Get
    End Property

    Public ReadOnly Property FontSizePt As Integer
        Get
            Return _FontSizePt
        End Get
    End Property

    Private ReadOnly _QuestionId As Integer = 0
    Private ReadOnly _ScreenPoint As Point = Point.Empty
    Private ReadOnly _CreateAnswerAutomation As Boolean
    Private ReadOnly _FontSizePt As Integer
End Class
