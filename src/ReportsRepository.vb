' Reads exam report data from a SQLite database opened read-only and turns it into exam lists,
' per-exam summaries and per-question statistics. Non-negative exam IDs are answered from the
' exam, sheet and result tables. Negative IDs go to OMRMobileSessionReportRepository, which also
' appends its own choices to the exam list. When an exam has no stored results or question
' responses, the summary and question analysis fall back to MobileGradingResultInbox rows, whose
' answers JSON is parsed per question. Each public query opens its own connection, checks which
' tables exist first, and returns empty or zero values when the file or a table is missing.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

Public NotInheritable Class ReportsRepository
    Private ReadOnly _databasePath As String
    ''' <summary>
    ''' Serves every report ID below zero. It also adds its report choices to GetExams, so both ID
    ''' spaces appear in one list.
    ''' </summary>
    Private ReadOnly _mobileSessionReports As New OMRMobileSessionReportRepository()

    ''' <summary>
    ''' A null, empty or whitespace path falls through to the working database path, so the default
    ''' constructor and an explicit Nothing behave the same.
    ''' </summary>
    Public Sub New(Optional databasePath As String = Nothing)
        If Not String.IsNullOrWhiteSpace(databasePath) Then
            _databasePath = databasePath
            Return
        End If

        ' Resolved once here; every later query uses this fixed path even if the working path
        ' changes afterwards.
        _databasePath = ResolveWorkingDatabasePath()
    End Sub

    Public ReadOnly Property DatabasePath As String
        Get
            Return _databasePath
        End Get
    End Property

    ''' <summary>
    ''' Lists active exams, newest Exam_ID first; a NULL Is_Active counts as active. Text columns
    ''' are coalesced to empty strings. If the database file is missing, the method returns before
    ''' session report choices are appended.
    ''' </summary>
    Public Function GetExams() As List(Of ReportExamItem)
        Dim result As New List(Of ReportExamItem)()
        If Not File.Exists(_databasePath) Then Return result

        Using connection As SqliteConnection = CreateReadOnlyConnection()
            connection.Open()
            ' A database without an Exams table still yields the appended session choices rather
            ' than an error.
            If TableExists(connection, "Exams") Then
                Using command As SqliteCommand = connection.CreateCommand()
                    command.CommandText = "SELECT Exam_ID, COALESCE(Exam_Title, ''), " & _
                                          "COALESCE(Exam_Code, ''), COALESCE(Grade_Name, ''), " & _
                                          "COALESCE(Exam_Date, ''), COALESCE(Exam_Type, '') " & _
                                          "FROM Exams WHERE COALESCE(Is_Active, 1) = 1 " & _
                                          "ORDER BY Exam_ID DESC;"
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        While reader.Read()
                            result.Add(New ReportExamItem With {
                                .ExamId = ReadInt64(reader, 0),
                                .Title = ReadString(reader, 1),
                                .Code = ReadString(reader, 2),
                                .GradeName = ReadString(reader, 3),
                                .ExamDate = ReadString(reader, 4),
                                .ExamType = ReadString(reader, 5)
                            })
                        End While
                    End Using
                End Using
            End If
        End Using

        ' Appended after the SQL rows, so session entries always follow the exam entries in the
        ' returned order.
        _mobileSessionReports.AppendReportChoices(result)
        Return result
    End Function

    ''' <summary>
    ''' Only delegates. It does not consult the SQLite file at this level.
    ''' </summary>
    Public Function IsUnifiedMobileSessionReport(reportId As Long) As Boolean
        Return _mobileSessionReports.IsUnifiedSessionReport(reportId)
    End Function

    Public Function GetUnifiedStudentResults(reportId As Long) As List(Of MobileGradingResultInboxRow)
        Return _mobileSessionReports.GetStudentResults(reportId)
    End Function

    ''' <summary>
    ''' Negative IDs bypass SQLite entirely. Otherwise the sheet and result tables are aggregated,
    ''' falling back to the mobile inbox when no result rows exist. PassRate is derived last from
    ''' PassedCount and ResultCount.
    ''' </summary>
    Public Function GetExamSummary(examId As Long) As ExamReportSummary
        If examId < 0 Then
            Return _mobileSessionReports.GetSummary(examId)
        End If

        Dim result As New ExamReportSummary With {.ExamId = examId}
        If Not File.Exists(_databasePath) Then Return result

        Using connection As SqliteConnection = CreateReadOnlyConnection()
            connection.Open()
            ' Read before the aggregates, so the inbox fallback can only raise it through
            ' Math.Max, never lower it.
            result.QuestionCount = ReadQuestionCount(connection, examId)

            If TableExists(connection, "StudentExamSheets") AndAlso
               TableExists(connection, "StudentExamResults") Then
                Using command As SqliteCommand = connection.CreateCommand()
                    ' One aggregate row, returned even when no results match, so every COALESCE
                    ' turns empty aggregates into 0. SheetCount counts current sheet copies
                    ' independently of results; a NULL Is_Current_Copy counts as current. A result
                    ' passes at 50 percent or more, using Score_Percentage or else
                    ' Obtained/Maximum*100; for example, 18 of 24 gives 75 and passes, and
                    ' Maximum_Score 0 gives 0.
                    command.CommandText =
                        "SELECT " &
                        "(SELECT COUNT(*) " &
                        "   FROM StudentExamSheets s0 " &
                        "   WHERE s0.Exam_ID = $examId " &
                        "     AND COALESCE(s0.Is_Current_Copy, 1) = 1) AS SheetCount, " &
                        "COUNT(DISTINCT r.Result_ID) AS ResultCount, " &
                        "COALESCE(AVG(r.Obtained_Score), 0) AS AverageScore, " &
                        "COALESCE(MAX(r.Obtained_Score), 0) AS HighestScore, " &
                        "COALESCE(MIN(r.Obtained_Score), 0) AS LowestScore, " &
                        "COALESCE(AVG(COALESCE(r.Score_Percentage, " &
                        "       CASE WHEN r.Maximum_Score > 0 " &
                        "            THEN r.Obtained_Score * 100.0 / r.Maximum_Score " &
                        "            ELSE 0 END)), 0) AS AveragePercentage, " &
                        "COALESCE(SUM(CASE WHEN COALESCE(r.Score_Percentage, " &
                        "       CASE WHEN r.Maximum_Score > 0 " &
                        "            THEN r.Obtained_Score * 100.0 / r.Maximum_Score " &
                        "            ELSE 0 END) >= 50 " &
                        "       THEN 1 ELSE 0 END), 0) AS PassedCount, " &
                        "COALESCE(SUM(CASE WHEN r.Result_Status = 'NeedsReview' " &
                        "       OR COALESCE(r.Review_Count, 0) > 0 " &
                        "       THEN 1 ELSE 0 END), 0) AS ReviewResultCount, " &
                        "COALESCE(SUM(r.Correct_Count), 0) AS CorrectCount, " &
                        "COALESCE(SUM(r.Incorrect_Count), 0) AS IncorrectCount, " &
                        "COALESCE(SUM(r.Blank_Count), 0) AS BlankCount, " &
                        "COALESCE(SUM(r.Multiple_Mark_Count), 0) AS MultipleMarkCount, " &
                        "COALESCE(SUM(r.Review_Count), 0) AS ReviewCount " &
                        "FROM StudentExamResults r " &
                        "INNER JOIN StudentExamSheets s " &
                        "        ON s.Student_Exam_Sheet_ID = r.Student_Exam_Sheet_ID " &
                        "WHERE s.Exam_ID = $examId;"
                    command.Parameters.AddWithValue("$examId", examId)
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        ' An aggregate query without GROUP BY yields one row, so this branch runs
                        ' whenever both tables exist.
                        If reader.Read() Then
                            result.SheetCount = ReadInt64(reader, 0)
                            result.ResultCount = ReadInt64(reader, 1)
                            result.AverageScore = ReadDouble(reader, 2)
                            result.HighestScore = ReadDouble(reader, 3)
                            result.LowestScore = ReadDouble(reader, 4)
                            result.AveragePercentage = ReadDouble(reader, 5)
                            result.PassedCount = ReadInt64(reader, 6)
                            result.ReviewResultCount = ReadInt64(reader, 7)
                            result.CorrectCount = ReadInt64(reader, 8)
                            result.IncorrectCount = ReadInt64(reader, 9)
                            result.BlankCount = ReadInt64(reader, 10)
                            result.MultipleMarkCount = ReadInt64(reader, 11)
                            result.ReviewCount = ReadInt64(reader, 12)
                        End If
                    End Using
                End Using
            End If

            ' Triggers both when the tables are missing and when they exist but hold no results
            ' for this exam. The inbox then overwrites SheetCount and ResultCount.
            If result.ResultCount = 0 Then
                LoadMobileInboxSummary(connection, examId, result)
            End If
        End Using

        ' The guard avoids dividing by zero. For example, 7 passed of 10 results gives a PassRate
        ' of 70.0, and with no results PassRate keeps its default.
        If result.ResultCount > 0 Then
            result.PassRate = result.PassedCount * 100.0 / result.ResultCount
        End If

        Return result
    End Function

    ''' <summary>
    ''' Chooses one source per call. That is the session repository for negative IDs, otherwise
    ''' ExamQuestions rows with per-question tallies. It falls back to the mobile inbox when
    ''' question tables are missing, when no active questions exist, or when none of the questions
    ''' has any response.
    ''' </summary>
    Public Function GetQuestionAnalysis(examId As Long) As List(Of QuestionReportRow)
        If examId < 0 Then
            Return _mobileSessionReports.GetQuestionAnalysis(examId)
        End If

        Dim result As New List(Of QuestionReportRow)()
        If Not File.Exists(_databasePath) Then Return result

        Using connection As SqliteConnection = CreateReadOnlyConnection()
            connection.Open()
            If Not TableExists(connection, "ExamQuestions") OrElse
               Not TableExists(connection, "ExamSheetVersions") Then
                Return GetMobileInboxQuestionAnalysis(connection, examId)
            End If

            ' Without both tables, the simpler query below returns the question list with every
            ' statistic set to zero.
            Dim hasQuestionResults As Boolean =
                TableExists(connection, "StudentQuestionResults") AndAlso
                TableExists(connection, "StudentExamSheets")

            Using command As SqliteCommand = connection.CreateCommand()
                If hasQuestionResults Then
                    ' The LEFT JOIN keeps questions that have no responses, and COUNT over
                    ' Question_Result_ID counts only matched rows, so such questions show 0. The
                    ' EXISTS clause limits responses to sheets belonging to this exam. A response
                    ' is counted as review when its status is NeedsReview or it was manually
                    ' reviewed, so it may also appear in another status count.
                    command.CommandText =
                        "SELECT eq.Question_ID, eq.Question_Number, " &
                        "COALESCE(eq.Question_Text, ''), " &
                        "COALESCE(eq.Score_Value, 0), " &
                        "COUNT(sqr.Question_Result_ID), " &
                        "COALESCE(SUM(CASE WHEN sqr.Answer_Status = 'Correct' " &
                        "       THEN 1 ELSE 0 END), 0), " &
                        "COALESCE(SUM(CASE WHEN sqr.Answer_Status = 'Incorrect' " &
                        "       THEN 1 ELSE 0 END), 0), " &
                        "COALESCE(SUM(CASE WHEN sqr.Answer_Status = 'Blank' " &
                        "       THEN 1 ELSE 0 END), 0), " &
                        "COALESCE(SUM(CASE WHEN sqr.Answer_Status = 'MultipleMarks' " &
                        "       THEN 1 ELSE 0 END), 0), " &
                        "COALESCE(SUM(CASE WHEN sqr.Answer_Status = 'NeedsReview' " &
                        "       OR COALESCE(sqr.Is_Manually_Reviewed, 0) = 1 " &
                        "       THEN 1 ELSE 0 END), 0), " &
                        "COALESCE(AVG(sqr.Detection_Confidence), 0) " &
                        "FROM ExamQuestions eq " &
                        "INNER JOIN ExamSheetVersions ev " &
                        "        ON ev.Exam_Sheet_Version_ID = eq.Exam_Sheet_Version_ID " &
                        "LEFT JOIN StudentQuestionResults sqr " &
                        "       ON sqr.Question_ID = eq.Question_ID " &
                        "      AND sqr.Exam_Sheet_Version_ID = eq.Exam_Sheet_Version_ID " &
                        "      AND EXISTS ( " &
                        "         SELECT 1 FROM StudentExamSheets sx " &
                        "          WHERE sx.Student_Exam_Sheet_ID = sqr.Student_Exam_Sheet_ID " &
                        "            AND sx.Exam_ID = $examId) " &
                        "WHERE ev.Exam_ID = $examId " &
                        "  AND COALESCE(eq.Is_Active, 1) = 1 " &
                        "GROUP BY eq.Question_ID, eq.Question_Number, " &
                        "         eq.Question_Text, eq.Score_Value " &
                        "ORDER BY eq.Question_Number, eq.Question_ID;"
                Else
                    ' The placeholder zeros keep the same eleven column positions, so the shared
                    ' reader loop below works for both query forms.
                    command.CommandText =
                        "SELECT eq.Question_ID, eq.Question_Number, " &
                        "COALESCE(eq.Question_Text, ''), " &
                        "COALESCE(eq.Score_Value, 0), " &
                        "0, 0, 0, 0, 0, 0, 0 " &
                        "FROM ExamQuestions eq " &
                        "INNER JOIN ExamSheetVersions ev " &
                        "        ON ev.Exam_Sheet_Version_ID = eq.Exam_Sheet_Version_ID " &
                        "WHERE ev.Exam_ID = $examId " &
                        "  AND COALESCE(eq.Is_Active, 1) = 1 " &
                        "ORDER BY eq.Question_Number, eq.Question_ID;"
                End If
                command.Parameters.AddWithValue("$examId", examId)
                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim q As New QuestionReportRow With {
                            .QuestionId = ReadInt64(reader, 0),
                            .QuestionNumber = ReadInt32(reader, 1),
                            .QuestionText = ReadString(reader, 2),
                            .MaximumScore = ReadDouble(reader, 3),
                            .ResponseCount = ReadInt64(reader, 4),
                            .CorrectCount = ReadInt64(reader, 5),
                            .IncorrectCount = ReadInt64(reader, 6),
                            .BlankCount = ReadInt64(reader, 7),
                            .MultipleMarkCount = ReadInt64(reader, 8),
                            .ReviewCount = ReadInt64(reader, 9),
                            .AverageConfidence = ReadDouble(reader, 10)
                        }
                        ' CorrectRate is the percentage of responses that are correct. For
                        ' example, 12 correct of 16 responses gives 75.0; with no responses it
                        ' keeps its default.
                        If q.ResponseCount > 0 Then
                            q.CorrectRate = q.CorrectCount * 100.0 / q.ResponseCount
                        End If
                        result.Add(q)
                    End While
                End Using
            End Using

            If result.Count = 0 Then
                Return GetMobileInboxQuestionAnalysis(connection, examId)
            End If

            ' Checked only after the SQL rows are built, so an exam with questions but no recorded
            ' answers still prefers inbox data.
            Dim hasQuestionResponses As Boolean = False
            For Each questionRow As QuestionReportRow In result
                If questionRow.ResponseCount > 0 Then
                    hasQuestionResponses = True
                    Exit For
                End If
            Next

            If Not hasQuestionResponses Then
                Dim mobileInboxRows As List(Of QuestionReportRow) = GetMobileInboxQuestionAnalysis(connection, examId)
                ' If the inbox is also empty, the zero-filled question rows from SQL are returned
                ' instead of an empty list.
                If mobileInboxRows.Count > 0 Then
                    Return mobileInboxRows
                End If
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Overwrites SheetCount and ResultCount with the inbox row count, since each inbox row is one
    ''' graded sheet. It adds the other counters onto the zeros left by the SQL step. It returns
    ''' without touching the summary when no usable inbox rows exist.
    ''' </summary>
    Private Shared Sub LoadMobileInboxSummary(connection As SqliteConnection,
                                              examId As Long,
                                              summary As ExamReportSummary)
        Dim rows As List(Of MobileInboxReportRow) = ReadMobileInboxRows(connection, examId)
        If rows.Count = 0 Then Return

        summary.SheetCount = rows.Count
        summary.ResultCount = rows.Count

        Dim totalScore As Double = 0
        Dim totalPercentage As Double = 0
        ' These start at the extreme values so the first row always replaces them. Because
        ' rows.Count is at least one here, they never leak into the summary.
        Dim highestScore As Double = Double.MinValue
        Dim lowestScore As Double = Double.MaxValue
        Dim maxQuestions As Long = 0

        For Each row As MobileInboxReportRow In rows
            If row.TotalQuestions > maxQuestions Then
                maxQuestions = row.TotalQuestions
            End If

            ' A stored percentage wins. Otherwise it is Obtained*100/Maximum, and 0 when Maximum
            ' is not positive. For example, 9 of 12 gives 75 and counts as passed below.
            Dim rowPercentage As Double = If(row.ScorePercentage.HasValue,
                                             row.ScorePercentage.Value,
                                             If(row.MaximumScore > 0,
                                                row.ObtainedScore * 100.0 / row.MaximumScore,
                                                0))

            totalScore += row.ObtainedScore
            totalPercentage += rowPercentage
            highestScore = Math.Max(highestScore, row.ObtainedScore)
            lowestScore = Math.Min(lowestScore, row.ObtainedScore)

            If rowPercentage >= 50 Then
                summary.PassedCount += 1
            End If

            ' The status is only trimmed and lowercased, not stripped of separators. A row counts
            ' once for review, either by status or by a positive ReviewCount.
            Select Case row.ResultStatus.Trim().ToLowerInvariant()
                Case "needsreview", "review"
                    summary.ReviewResultCount += 1
                Case Else
                    If row.ReviewCount > 0 Then
                        summary.ReviewResultCount += 1
                    End If
            End Select

            summary.CorrectCount += row.CorrectCount
            summary.IncorrectCount += row.IncorrectCount
            summary.BlankCount += row.BlankCount
            summary.MultipleMarkCount += row.MultipleMarkCount
            summary.ReviewCount += row.ReviewCount
        Next

        ' Keeps the larger of the ExamQuestions count read earlier and the widest inbox row.
        summary.QuestionCount = Math.Max(summary.QuestionCount, maxQuestions)
        ' Division is safe because the early return guarantees at least one row.
        summary.AverageScore = totalScore / rows.Count
        summary.HighestScore = highestScore
        summary.LowestScore = lowestScore
        summary.AveragePercentage = totalPercentage / rows.Count
    End Sub

    ''' <summary>
    ''' Builds one row per question position, numbered from 1, by walking each inbox row's
    ''' Answers_JSON array in order. Positions are pre-seeded from the largest Total_Questions so
    ''' unanswered positions still appear with zero counts. The array can extend that range further.
    ''' </summary>
    Private Shared Function GetMobileInboxQuestionAnalysis(connection As SqliteConnection,
                                                           examId As Long) As List(Of QuestionReportRow)
        Dim result As New List(Of QuestionReportRow)()
        Dim inboxRows As List(Of MobileInboxReportRow) = ReadMobileInboxRows(connection, examId)
        If inboxRows.Count = 0 Then Return result

        Dim maxQuestions As Integer = 0
        For Each row As MobileInboxReportRow In inboxRows
            If row.TotalQuestions <= 0 Then Continue For

            ' Clamped before CInt so a Long larger than Integer.MaxValue does not throw an
            ' overflow exception.
            Dim rowQuestionCount As Integer = If(row.TotalQuestions > Integer.MaxValue,
                                                 Integer.MaxValue,
                                                 CInt(row.TotalQuestions))
            If rowQuestionCount > maxQuestions Then
                maxQuestions = rowQuestionCount
            End If
        Next

        Dim stats As New Dictionary(Of Integer, MobileQuestionStats)()
        For questionIndex As Integer = 1 To maxQuestions
            stats(questionIndex) = New MobileQuestionStats()
        Next

        For Each row As MobileInboxReportRow In inboxRows
            ' Rows without answer JSON still contribute to the question range above, but add no
            ' responses.
            If String.IsNullOrWhiteSpace(row.AnswersJson) Then Continue For

            Try
                Using document As JsonDocument = JsonDocument.Parse(row.AnswersJson)
                    ' Continue For leaves the Using block, so the document is still disposed
                    ' before the next row.
                    If document.RootElement.ValueKind <> JsonValueKind.Array Then Continue For

                    ' The position in the array is the question number. Answers are never matched
                    ' by a question ID inside the JSON.
                    Dim questionIndex As Integer = 0
                    For Each answer As JsonElement In document.RootElement.EnumerateArray()
                        questionIndex += 1
                        ' Grows the table when an answers array is longer than every
                        ' Total_Questions value, so the final loop covers these extra positions.
                        If Not stats.ContainsKey(questionIndex) Then
                            stats(questionIndex) = New MobileQuestionStats()
                        End If
                        maxQuestions = Math.Max(maxQuestions, questionIndex)

                        Dim questionStats As MobileQuestionStats = stats(questionIndex)
                        questionStats.ResponseCount += 1

                        ' Status is read from status, or answerStatus when status is absent, then
                        ' normalized. For example, Needs_Review and needs-review both become
                        ' needsreview.
                        Dim status As String = NormalizeAnswerStatus(ReadJsonString(
                            answer, "status", "answerStatus"))
                        Select Case status
                            ' Each case also accepts one non-Latin spelling, built from code
                            ' points, compared after the same normalization.
                            Case "correct", "right", ChrW(&H635) & ChrW(&H62D) & ChrW(&H64A) & ChrW(&H62D)
                                questionStats.CorrectCount += 1
                            Case "wrong", "incorrect", "error",
                                 ChrW(&H62E) & ChrW(&H637) & ChrW(&H623)
                                questionStats.IncorrectCount += 1
                            Case "blank", "empty", ChrW(&H641) & ChrW(&H627) & ChrW(&H631) & ChrW(&H63A)
                                questionStats.BlankCount += 1
                            Case "multiple", "multiplemark", "multiplemarks",
                                 "ambiguous", "ambiguousmark",
                                 ChrW(&H645) & ChrW(&H62A) & ChrW(&H639) & ChrW(&H62F) & ChrW(&H62F)
                                questionStats.MultipleMarkCount += 1
                            Case "review", "needsreview", "needsmanualreview",
                                 ChrW(&H645) & ChrW(&H631) & ChrW(&H627) & ChrW(&H62C) & ChrW(&H639) & ChrW(&H629)
                                questionStats.ReviewCount += 1
                            ' Unknown or missing statuses, including an empty string, are counted
                            ' as review rather than dropped, so the five counts always add up to
                            ' ResponseCount.
                            Case Else
                                questionStats.ReviewCount += 1
                        End Select

                        Dim confidence As Double = 0
                        ' Only answers that carry a usable confidence join the average, so answers
                        ' without one do not pull it toward zero.
                        If TryReadJsonDouble(answer, confidence, "confidence",
                                             "detectionConfidence") Then
                            questionStats.ConfidenceTotal += confidence
                            questionStats.ConfidenceCount += 1
                        End If
                    Next
                End Using
            Catch ex As JsonException
                ' Malformed JSON skips only that row. Parse fails before any counting, so no
                ' partial tallies from the row remain.
                Continue For
            End Try
        Next

        For questionIndex As Integer = 1 To maxQuestions
            Dim questionStats As MobileQuestionStats = stats(questionIndex)
            ' Inbox rows carry no question IDs, text or scores, so the position doubles as the ID
            ' and each question is given a maximum score of 1.
            Dim row As New QuestionReportRow With {
                .QuestionId = questionIndex,
                .QuestionNumber = questionIndex,
                .QuestionText = String.Empty,
                .MaximumScore = 1,
                .ResponseCount = questionStats.ResponseCount,
                .CorrectCount = questionStats.CorrectCount,
                .IncorrectCount = questionStats.IncorrectCount,
                .BlankCount = questionStats.BlankCount,
                .MultipleMarkCount = questionStats.MultipleMarkCount,
                .ReviewCount = questionStats.ReviewCount,
                .AverageConfidence = If(questionStats.ConfidenceCount > 0,
                                        questionStats.ConfidenceTotal / questionStats.ConfidenceCount,
                                        0)
            }
            If row.ResponseCount > 0 Then
                row.CorrectRate = row.CorrectCount * 100.0 / row.ResponseCount
            End If
            result.Add(row)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Loads inbox rows in Mobile_Result_ID order, only when the table exists and the exam passes
    ''' CanUseMobileInboxForExam. The query itself has no exam filter.
    ''' </summary>
    Private Shared Function ReadMobileInboxRows(connection As SqliteConnection,
                                                examId As Long) As List(Of MobileInboxReportRow)
        Dim result As New List(Of MobileInboxReportRow)()
        If Not TableExists(connection, "MobileGradingResultInbox") Then Return result
        If Not CanUseMobileInboxForExam(connection, examId) Then Return result

        Using command As SqliteCommand = connection.CreateCommand()
            ' The exclusion is a plain text match: any raw JSON containing the quoted key
            ' sessionId is left out, wherever it appears. NULL raw JSON is coalesced to empty, so
            ' those rows are kept.
            command.CommandText =
                "SELECT Total_Questions, Correct_Count, Incorrect_Count, " &
                "Blank_Count, Multiple_Mark_Count, Review_Count, " &
                "Maximum_Score, Obtained_Score, Score_Percentage, Answers_JSON, Result_Status " &
                "FROM MobileGradingResultInbox " &
                "WHERE COALESCE(Raw_Result_JSON, '') NOT LIKE '%""sessionId""%' " &
                "ORDER BY Mobile_Result_ID;"
            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    result.Add(New MobileInboxReportRow With {
                        .TotalQuestions = ReadInt64(reader, 0),
                        .CorrectCount = ReadInt64(reader, 1),
                        .IncorrectCount = ReadInt64(reader, 2),
                        .BlankCount = ReadInt64(reader, 3),
                        .MultipleMarkCount = ReadInt64(reader, 4),
                        .ReviewCount = ReadInt64(reader, 5),
                        .MaximumScore = ReadDouble(reader, 6),
                        .ObtainedScore = ReadDouble(reader, 7),
                        .ScorePercentage = ReadNullableDouble(reader, 8),
                        .AnswersJson = ReadString(reader, 9),
                        .ResultStatus = ReadString(reader, 10)
                    })
                End While
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Inbox rows are attributed to an exam only when exactly one exam is active and it is the
    ''' requested one. With two active exams, or an inactive or unknown ID, it returns False and the
    ''' fallbacks yield nothing.
    ''' </summary>
    Private Shared Function CanUseMobileInboxForExam(connection As SqliteConnection,
                                                     examId As Long) As Boolean
        If Not TableExists(connection, "Exams") Then Return False

        Using totalCommand As SqliteCommand = connection.CreateCommand()
            totalCommand.CommandText =
                "SELECT COUNT(*) FROM Exams WHERE COALESCE(Is_Active, 1) = 1;"
            Dim activeExamCount As Long = Convert.ToInt64(totalCommand.ExecuteScalar(), CultureInfo.InvariantCulture)
            If activeExamCount <> 1 Then Return False
        End Using

        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "SELECT COUNT(*) FROM Exams " &
                "WHERE Exam_ID = $examId AND COALESCE(Is_Active, 1) = 1;"
            command.Parameters.AddWithValue("$examId", examId)
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture) = 1
        End Using
    End Function

    ''' <summary>
    ''' Returns the first listed property that is present and not null, trimmed. Non-string values
    ''' give their JSON text; for example, a number 1 gives "1", which matches no status case. It
    ''' returns empty for non-objects or when no property qualifies.
    ''' </summary>
    Private Shared Function ReadJsonString(source As JsonElement,
                                           ParamArray propertyNames() As String) As String
        If source.ValueKind <> JsonValueKind.Object Then Return String.Empty

        For Each propertyName As String In propertyNames
            Dim value As JsonElement
            If Not source.TryGetProperty(propertyName, value) Then Continue For
            If value.ValueKind = JsonValueKind.String Then
                Return If(value.GetString(), String.Empty).Trim()
            End If
            If value.ValueKind <> JsonValueKind.Null AndAlso
               value.ValueKind <> JsonValueKind.Undefined Then
                Return value.ToString().Trim()
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' result is reset to 0 first so a failed lookup never leaves a stale value. It accepts JSON
    ''' numbers, or strings parsed with invariant culture, trying properties in the given order. For
    ''' example, "0.87" succeeds, but "0,87" does not.
    ''' </summary>
    Private Shared Function TryReadJsonDouble(source As JsonElement,
                                              ByRef result As Double,
                                              ParamArray propertyNames() As String) As Boolean
        result = 0
        If source.ValueKind <> JsonValueKind.Object Then Return False

        For Each propertyName As String In propertyNames
            Dim value As JsonElement
            If Not source.TryGetProperty(propertyName, value) Then Continue For
            If value.ValueKind = JsonValueKind.Number AndAlso
               value.TryGetDouble(result) Then
                Return True
            End If
            If value.ValueKind = JsonValueKind.String AndAlso
               Double.TryParse(value.GetString(),
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               result) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Nothing becomes empty. Lowercasing and removing underscores, hyphens and spaces let
    ''' different spellings share one Select Case label. For example, Multiple Marks becomes
    ''' multiplemarks.
    ''' </summary>
    Private Shared Function NormalizeAnswerStatus(status As String) As String
        Return (If(status, String.Empty)).Trim().ToLowerInvariant().
            Replace("_", String.Empty).
            Replace("-", String.Empty).
            Replace(" ", String.Empty)
    End Function

    ''' <summary>
    ''' One inbox row as read from SQL. ScorePercentage is nullable so a missing stored percentage
    ''' can be told apart from a real 0 and recomputed.
    ''' </summary>
    Private NotInheritable Class MobileInboxReportRow
        Public Property TotalQuestions As Long
        Public Property CorrectCount As Long
        Public Property IncorrectCount As Long
        Public Property BlankCount As Long
        Public Property MultipleMarkCount As Long
        Public Property ReviewCount As Long
        Public Property MaximumScore As Double
        Public Property ObtainedScore As Double
        Public Property ScorePercentage As Double?
        Public Property AnswersJson As String = "[]"
        Public Property ResultStatus As String = String.Empty
    End Class

    ''' <summary>
    ''' Running tallies for one question position. Confidence is kept as a total and a count so the
    ''' average can be taken at the end.
    ''' </summary>
    Private NotInheritable Class MobileQuestionStats
        Public Property ResponseCount As Long
        Public Property CorrectCount As Long
        Public Property IncorrectCount As Long
        Public Property BlankCount As Long
        Public Property MultipleMarkCount As Long
        Public Property ReviewCount As Long
        Public Property ConfidenceTotal As Double
        Public Property ConfidenceCount As Long
    End Class

    ''' <summary>
    ''' Every query goes through this read-only connection, so the repository never writes.
    ''' Read-only mode does not create a missing file, which is why callers check File.Exists first
    ''' and return empty results.
    ''' </summary>
    Private Function CreateReadOnlyConnection() As SqliteConnection
        Dim builder As New SqliteConnectionStringBuilder() With {
            .DataSource = _databasePath,
            .Mode = SqliteOpenMode.ReadOnly,
            .Cache = SqliteCacheMode.Shared
        }
        Return New SqliteConnection(builder.ConnectionString)
    End Function

    ''' <summary>
    ''' Only real tables in sqlite_master count; a view with the same name returns False.
    ''' </summary>
    Private Shared Function TableExists(connection As SqliteConnection,
                                        tableName As String) As Boolean
        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "SELECT COUNT(*) FROM sqlite_master " &
                "WHERE type = 'table' AND name = $tableName;"
            command.Parameters.AddWithValue("$tableName", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
        End Using
    End Function

    ''' <summary>
    ''' Counts active questions across all sheet versions of the exam. It returns 0 instead of
    ''' failing when either table is missing.
    ''' </summary>
    Private Shared Function ReadQuestionCount(connection As SqliteConnection,
                                              examId As Long) As Long
        If Not TableExists(connection, "ExamQuestions") OrElse
           Not TableExists(connection, "ExamSheetVersions") Then
            Return 0
        End If

        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "SELECT COUNT(*) FROM ExamQuestions eq " &
                "INNER JOIN ExamSheetVersions ev " &
                "        ON ev.Exam_Sheet_Version_ID = eq.Exam_Sheet_Version_ID " &
                "WHERE ev.Exam_ID = $examId " &
                "  AND COALESCE(eq.Is_Active, 1) = 1;"
            command.Parameters.AddWithValue("$examId", examId)
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' EnsureDatabaseReady is called before the path is read, so the path is taken after that call.
    ''' </summary>
    Private Shared Function ResolveWorkingDatabasePath() As String
        OMRDatabaseManager.EnsureDatabaseReady()
        Return OMRDatabaseManager.WorkingDatabasePath
    End Function

    ''' <summary>
    ''' The Read helpers map SQL NULL to empty or zero and convert with invariant culture, so
    ''' numbers stored as text such as "12.5" read the same on any system locale.
    ''' </summary>
    Private Shared Function ReadString(reader As SqliteDataReader,
                                       ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return String.Empty
        Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadInt64(reader As SqliteDataReader,
                                      ordinal As Integer) As Long
        If reader.IsDBNull(ordinal) Then Return 0
        Return Convert.ToInt64(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadInt32(reader As SqliteDataReader,
                                      ordinal As Integer) As Integer
        If reader.IsDBNull(ordinal) Then Return 0
        Return Convert.ToInt32(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadDouble(reader As SqliteDataReader,
                                       ordinal As Integer) As Double
        If reader.IsDBNull(ordinal) Then Return 0
        Return Convert.ToDouble(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Unlike ReadDouble, NULL stays Nothing here so the percentage fallback in
    ''' LoadMobileInboxSummary can run.
    ''' </summary>
    Private Shared Function ReadNullableDouble(reader As SqliteDataReader,
                                               ordinal As Integer) As Double?
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return Convert.ToDouble(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function
End Class
