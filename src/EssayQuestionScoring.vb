' Turns one row of essay score bubbles into a score, where the bubble at index i means a score of
' i, and totals such scores. ScoreBubbleCount gives the row length that ReadMarkedScore requires.
' ReadMarkedScore produces an EssayScoreResult, and SumEssayScores and CombineWithObjectiveScore
' accept only Valid results, adding them through CheckedAdd in 64-bit arithmetic to detect
' overflow.
Imports System.Collections.Generic
Imports System.Linq

Public NotInheritable Class EssayScoreResult
    Public ReadOnly Property Status As EssayScoreStatus
    Public ReadOnly Property Score As Integer?

    Public Sub New(status As EssayScoreStatus, score As Integer?)
        Me.Status = status
        Me.Score = score
    End Sub
End Class

Public NotInheritable Class EssayQuestionScoring
    Private Sub New()
    End Sub

    Public Shared Function ScoreBubbleCount(maximumScore As Integer) As Integer
        ' Integer.MaxValue is excluded because adding one for the zero bubble would overflow. A
        ' maximum of 10 gives 11 bubbles, for 0 through 10.
        If maximumScore <= 0 OrElse maximumScore = Integer.MaxValue Then
            Throw New ArgumentOutOfRangeException(
                NameOf(maximumScore),
                "Essay maximum score must be a positive whole number.")
        End If

        Return maximumScore + 1
    End Function

    Public Shared Function ReadMarkedScore(
        markedBubbles As IReadOnlyList(Of Boolean),
        maximumScore As Integer) As EssayScoreResult
        ' A bad maximum returns an InvalidMaximum status here, while a row of the wrong length
        ' throws.
        If maximumScore <= 0 OrElse maximumScore = Integer.MaxValue Then
            Return New EssayScoreResult(EssayScoreStatus.InvalidMaximum, Nothing)
        End If

        Dim expectedBubbleCount = maximumScore + 1
        If markedBubbles Is Nothing OrElse markedBubbles.Count <> expectedBubbleCount Then
            Throw New ArgumentException(
                "The essay mark row must contain one bubble for each integer score from 0 to maximumScore.",
                NameOf(markedBubbles))
        End If

        ' A value of -1 means no mark has been seen yet. The row [F,F,T,F] gives Valid with a
        ' score of 2, and [T,F,T] stops at the second mark with MultipleMarks.
        Dim markedScore = -1
        For scoreValue = 0 To markedBubbles.Count - 1
            If markedBubbles(scoreValue) Then
                If markedScore >= 0 Then
                    Return New EssayScoreResult(EssayScoreStatus.MultipleMarks, Nothing)
                End If

                markedScore = scoreValue
            End If
        Next

        If markedScore < 0 Then
            Return New EssayScoreResult(EssayScoreStatus.Unmarked, Nothing)
        End If

        Return New EssayScoreResult(EssayScoreStatus.Valid, markedScore)
    End Function

    Public Shared Function SumEssayScores(results As IEnumerable(Of EssayScoreResult)) As Integer
        If results Is Nothing Then
            Throw New ArgumentNullException(NameOf(results))
        End If

        Dim totalScore = 0
        For Each result In results
            ' A single unmarked or invalid result aborts the whole total rather than being
            ' skipped. An empty sequence sums to 0.
            If result Is Nothing OrElse
               result.Status <> EssayScoreStatus.Valid OrElse
               Not result.Score.HasValue Then
                Throw New InvalidOperationException(
                    "An essay question has an unrecorded or invalid mark.")
            End If

            totalScore = CheckedAdd(totalScore, result.Score.Value)
        Next

        Return totalScore
    End Function

    Public Shared Function CombineWithObjectiveScore(
        objectiveScore As Integer,
        essayScores As IEnumerable(Of EssayScoreResult)) As Integer
        ' Essay scores are bubble indices and so are never negative, which means only the
        ' objective part needs this check.
        If objectiveScore < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(objectiveScore))
        End If

        Return CheckedAdd(objectiveScore, SumEssayScores(essayScores))
    End Function

    Private Shared Function CheckedAdd(a As Integer, b As Integer) As Integer
        ' Widening to Long lets Integer.MaxValue + 1 be detected instead of wrapping around.
        Dim sum = CLng(a) + CLng(b)
        If sum > Integer.MaxValue OrElse sum < Integer.MinValue Then
            Throw New OverflowException("The combined score exceeds the supported integer range.")
        End If

        Return CInt(sum)
    End Function
End Class
