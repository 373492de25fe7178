' Turns mobile grading results into report entries grouped by session, and computes student lists,
' summary statistics and per-question counts for those entries. AppendReportChoices must run
' first: it rebuilds the shared group map and assigns each group a negative report id, which the
' other instance methods then look up. Session and model identity come from each row's
' RawResultJson through ReadIdentity. Rows without a session id form one unassigned group that
' keeps every row and gets summaries but no student list or question analysis.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.Json

Public NotInheritable Class OMRMobileSessionReportRepository
    ''' <summary>
    ''' Maps each negative report id from the last AppendReportChoices call to that group's rows; it
    ''' is replaced on every call.
    ''' </summary>
    Private ReadOnly _groups As New Dictionary(Of Long, List(Of MobileGradingResultInboxRow))()
    ''' <summary>
    ''' Report ids of the unassigned group; holds at most one id.
    ''' </summary>
    Private ReadOnly _unassignedGroups As New HashSet(Of Long)()

    Public Sub AppendReportChoices(exams As List(Of ReportExamItem))
        ' Clearing both maps first means ids from an earlier call stop resolving.
        _groups.Clear()
        _unassignedGroups.Clear()
        Dim rows = OMRMobileGradingResultRepository.GetReceivedResults()
        Dim sessionGroups As New Dictionary(Of String, List(Of MobileGradingResultInboxRow))(StringComparer.Ordinal)
        Dim sessionLabels As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each row In rows
            Dim sessionId = String.Empty
            Dim sessionName = String.Empty
            Dim modelId = String.Empty
            Dim modelName = String.Empty
            ReadIdentity(row.RawResultJson, sessionId, sessionName, modelId, modelName)
            ' Rows whose raw JSON lacks a string sessionId, is not an object, or fails to parse
            ' all fall into the single "unassigned" key.
            Dim key = If(sessionId.Length > 0, "session:" & sessionId, "unassigned")
            If Not sessionGroups.ContainsKey(key) Then sessionGroups(key) = New List(Of MobileGradingResultInboxRow)()
            sessionGroups(key).Add(row)
            ' The label comes from the first row seen for a session: its name, or the id if that
            ' row had no name.
            If Not sessionLabels.ContainsKey(key) Then
                sessionLabels(key) = If(sessionName.Length > 0, sessionName, sessionId)
            End If
        Next

        Dim id As Long = -1
        ' With ordinal ordering, every "session:" key sorts before "unassigned", so sessions get
        ' -1, -2 and so on, and the unassigned group, if any, takes the last id.
        For Each entry In sessionGroups.OrderBy(Function(x) x.Key, StringComparer.Ordinal)
            Dim unassigned = entry.Key = "unassigned"
            ' Session groups are reduced to one row per student; the unassigned group keeps
            ' duplicates.
            Dim values = If(unassigned, entry.Value, LatestPerStudent(entry.Value))
            _groups(id) = values
            If unassigned Then _unassignedGroups.Add(id)
            ' Code drops the 8-character "session:" prefix, so key "session:A7" gives code "A7".
            exams.Add(New ReportExamItem With {
                .ExamId = id,
                .Title = If(unassigned, "Unassigned mobile results (not linked to an exam)", "Mobile session: " & sessionLabels(entry.Key)),
                .Code = If(unassigned, String.Empty, entry.Key.Substring(8))
            })
            id -= 1
        Next
    End Sub

    ''' <summary>
    ''' True only for ids from the last AppendReportChoices call that belong to a session group.
    ''' </summary>
    Public Function IsUnifiedSessionReport(reportId As Long) As Boolean
        Return _groups.ContainsKey(reportId) AndAlso Not _unassignedGroups.Contains(reportId)
    End Function

    Public Function GetStudentResults(reportId As Long) As List(Of MobileGradingResultInboxRow)
        Dim values As List(Of MobileGradingResultInboxRow) = Nothing
        ' Unknown and unassigned ids give an empty list. Otherwise a new list is returned, so
        ' callers cannot change the stored group.
        If Not IsUnifiedSessionReport(reportId) OrElse Not _groups.TryGetValue(reportId, values) Then Return New List(Of MobileGradingResultInboxRow)()
        Return New List(Of MobileGradingResultInboxRow)(values)
    End Function

    ''' <summary>
    ''' Falls back to modelId when modelName is missing. It returns an empty string when neither is
    ''' a string property or the JSON cannot be parsed.
    ''' </summary>
    Public Shared Function GetResultModelName(raw As String) As String
        Dim sessionId = String.Empty
        Dim sessionName = String.Empty
        Dim modelId = String.Empty
        Dim modelName = String.Empty
        ReadIdentity(raw, sessionId, sessionName, modelId, modelName)
        Return If(modelName.Length > 0, modelName, modelId)
    End Function

    ''' <summary>
    ''' Rows are visited from highest MobileResultId down, so the first row kept for a student key
    ''' is the newest. The key uses the first non-blank of StudentId, QrPayload, lower-cased
    ''' StudentName, and finally ResultUid, so rows with no identity are never merged.
    ''' </summary>
    Private Shared Function LatestPerStudent(rows As List(Of MobileGradingResultInboxRow)) As List(Of MobileGradingResultInboxRow)
        ' Ignoring case means "id:S01" and "id:s01" count as the same student.
        Dim result As New Dictionary(Of String, MobileGradingResultInboxRow)(StringComparer.OrdinalIgnoreCase)
        For Each row In rows.OrderByDescending(Function(r) r.MobileResultId)
            Dim key = String.Empty
            If Not String.IsNullOrWhiteSpace(row.StudentId) Then key = "id:" & row.StudentId.Trim()
            If key.Length = 0 AndAlso Not String.IsNullOrWhiteSpace(row.QrPayload) Then key = "qr:" & row.QrPayload.Trim()
            If key.Length = 0 AndAlso Not String.IsNullOrWhiteSpace(row.StudentName) Then key = "name:" & row.StudentName.Trim().ToLowerInvariant()
            If key.Length = 0 Then key = "result:" & row.ResultUid
            If Not result.ContainsKey(key) Then result(key) = row
        Next
        ' The output is ordered by student name with current-culture, case-insensitive comparison,
        ' not by result id.
        Return result.Values.OrderBy(Function(r) r.StudentName, StringComparer.CurrentCultureIgnoreCase).ToList()
    End Function

    Public Function GetSummary(reportId As Long) As ExamReportSummary
        Dim summary As New ExamReportSummary With {.ExamId = reportId}
        Dim values As List(Of MobileGradingResultInboxRow) = Nothing
        ' Unknown or empty groups return a summary with only ExamId set, and their highest and
        ' lowest scores are left untouched.
        If Not _groups.TryGetValue(reportId, values) OrElse values.Count = 0 Then Return summary
        summary.ResultCount = values.Count
        summary.SheetCount = values.Count
        Dim totalScore As Double = 0
        Dim totalPct As Double = 0
        ' Seeding with the extreme values lets the first row replace both bounds.
        summary.HighestScore = Double.MinValue
        summary.LowestScore = Double.MaxValue
        For Each row In values
            summary.QuestionCount = Math.Max(summary.QuestionCount, row.TotalQuestions)
            ' A stored percentage wins. Otherwise it is derived, so 18 of 24 gives 75. A zero
            ' maximum gives 0.
            Dim pct = If(row.ScorePercentage.HasValue, row.ScorePercentage.Value, If(row.MaximumScore > 0, row.ObtainedScore * 100 / row.MaximumScore, 0))
            totalScore += row.ObtainedScore : totalPct += pct
            summary.HighestScore = Math.Max(summary.HighestScore, row.ObtainedScore)
            summary.LowestScore = Math.Min(summary.LowestScore, row.ObtainedScore)
            ' A row passes at 50 percent or more, judged on the same percentage that feeds the
            ' average.
            If pct >= 50 Then summary.PassedCount += 1
            ' A row counts once toward ReviewResultCount even when it has several review marks.
            If row.ReviewCount > 0 OrElse String.Equals(row.ResultStatus, "NeedsReview", StringComparison.OrdinalIgnoreCase) Then summary.ReviewResultCount += 1
            summary.CorrectCount += row.CorrectCount
            summary.IncorrectCount += row.IncorrectCount
            summary.BlankCount += row.BlankCount
            summary.MultipleMarkCount += row.MultipleMarkCount
            summary.ReviewCount += row.ReviewCount
        Next
        summary.AverageScore = totalScore / values.Count
        summary.AveragePercentage = totalPct / values.Count
        ' For example, 3 passes out of 4 rows gives 75.
        summary.PassRate = summary.PassedCount * 100 / values.Count
        Return summary
    End Function

    Public Function GetQuestionAnalysis(reportId As Long) As List(Of QuestionReportRow)
        Dim result As New List(Of QuestionReportRow)()
        Dim values As List(Of MobileGradingResultInboxRow) = Nothing
        ' Unknown and unassigned ids give an empty list.
        If Not _groups.TryGetValue(reportId, values) OrElse _unassignedGroups.Contains(reportId) Then Return result
        Dim modelGroups As New SortedDictionary(Of String, List(Of MobileGradingResultInboxRow))(StringComparer.Ordinal)
        Dim modelNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each row In values
            Dim sessionId = String.Empty
            Dim sessionName = String.Empty
            Dim modelId = String.Empty
            Dim modelName = String.Empty
            ReadIdentity(row.RawResultJson, sessionId, sessionName, modelId, modelName)
            ' Rows without a modelId share the "unknown-map" group. The sorted dictionary orders
            ' models ordinally by key.
            Dim modelKey = If(modelId.Length > 0, modelId, "unknown-map")
            If Not modelGroups.ContainsKey(modelKey) Then
                modelGroups(modelKey) = New List(Of MobileGradingResultInboxRow)()
                modelNames(modelKey) = If(modelName.Length > 0, modelName, modelKey)
            End If
            modelGroups(modelKey).Add(row)
        Next
        Dim order As Integer = 0
        For Each modelGroup In modelGroups
            ' Slots per question are: 0 responses, 1 correct, 2 incorrect, 3 blank, 4 multiple
            ' marks, 5 review statuses and any other or missing status.
            Dim stats As New SortedDictionary(Of Integer, Long())()
            For Each row In modelGroup.Value
                Try
                    Using doc = JsonDocument.Parse(row.AnswersJson)
                        ' A non-array root skips the whole row, and so does a JsonException from
                        ' parsing.
                        If doc.RootElement.ValueKind <> JsonValueKind.Array Then Continue For
                        Dim questionNo = 0
                        For Each answer In doc.RootElement.EnumerateArray()
                            ' Question numbers are array positions starting at 1, so answers are
                            ' assumed to be in question order.
                            questionNo += 1
                            If Not stats.ContainsKey(questionNo) Then stats(questionNo) = New Long(5) {}
                            Dim item = stats(questionNo)
                            item(0) += 1
                            Dim status = String.Empty
                            ' Status counts only when the element is an object with a string
                            ' "status". It is trimmed and lower-cased before matching.
                            If answer.ValueKind = JsonValueKind.Object AndAlso answer.TryGetProperty("status", Nothing) AndAlso answer.GetProperty("status").ValueKind = JsonValueKind.String Then status = answer.GetProperty("status").GetString().Trim().ToLowerInvariant()
                            Select Case status
                                Case "correct", "right" : item(1) += 1
                                Case "wrong", "incorrect", "error" : item(2) += 1
                                Case "blank", "empty" : item(3) += 1
                                Case "multiple", "multiplemark", "multiplemarks", "ambiguous" : item(4) += 1
                                ' Unrecognised, missing or non-string statuses all go to slot 5.
                                Case Else : item(5) += 1
                            End Select
                        Next
                    End Using
                Catch ex As JsonException
                End Try
            Next
            For Each pair In stats
                order += 1
                Dim counts = pair.Value
                ' The order counter runs across all models, so ids stay unique in the combined
                ' list while the text keeps the model name and the per-model question number. For
                ' example, 12 correct out of 16 responses gives a CorrectRate of 75.
                result.Add(New QuestionReportRow With {.QuestionId = order, .QuestionNumber = order,
                    .QuestionText = modelNames(modelGroup.Key) & " · Question " & pair.Key.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    .ResponseCount = counts(0), .CorrectCount = counts(1), .IncorrectCount = counts(2), .BlankCount = counts(3),
                    .MultipleMarkCount = counts(4), .ReviewCount = counts(5), .CorrectRate = If(counts(0) > 0, counts(1) * 100 / counts(0), 0), .MaximumScore = 1})
            Next
        Next
        Return result
    End Function

    Private Shared Sub ReadIdentity(raw As String, ByRef sessionId As String, ByRef sessionName As String, ByRef modelId As String, ByRef modelName As String)
        ' Outputs are reset first, so a parse failure or a non-object root leaves all four values
        ' empty rather than stale.
        sessionId = String.Empty : sessionName = String.Empty : modelId = String.Empty : modelName = String.Empty
        Try
            Using doc = JsonDocument.Parse(raw)
                Dim root = doc.RootElement
                If root.ValueKind <> JsonValueKind.Object Then Return
                sessionId = ReadProperty(root, "sessionId")
                sessionName = ReadProperty(root, "sessionName")
                modelId = ReadProperty(root, "modelId")
                modelName = ReadProperty(root, "modelName")
            End Using
        Catch ex As System.Text.Json.JsonException
        End Try
    End Sub

    Private Shared Function ReadProperty(root As JsonElement, name As String) As String
        Dim item As JsonElement
        ' Only string-valued properties are read, trimmed. Numbers, nulls and other kinds give an
        ' empty string.
        If root.TryGetProperty(name, item) AndAlso item.ValueKind = JsonValueKind.String Then Return If(item.GetString(), String.Empty).Trim()
        Return String.Empty
    End Function
End Class
