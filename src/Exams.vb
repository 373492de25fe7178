' Reads and writes exam rows in the SQLite Exams table, with ExamRecord as the row shape and
' ExamRepository holding only shared methods. Add, Update and Deactivate follow the same order:
' report the operation to the license monitor, stop if it is blocked, validate and normalize
' arguments, and only then open a connection. Add and Update also check that the exam code is not
' taken, then confirm on the write connection that the subject is active before running the
' statement. Deactivation is soft: it clears Is_Active, and GetActiveExams filters on that flag.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' Filled by GetActiveExams, where SubjectName comes from the joined Subjects row rather than the
''' Exams table.
''' </summary>
Public Class ExamRecord
    Public Property ExamID As Integer
    Public Property ExamUID As String = String.Empty
    Public Property SubjectID As Integer
    Public Property SubjectName As String = String.Empty
    Public Property ExamTitle As String = String.Empty
    ''' <summary>
    ''' ExamCode, GradeName, AcademicYear, TermName and ExamDate stay Nothing when their columns are
    ''' NULL.
    ''' </summary>
    Public Property ExamCode As String
    Public Property ExamType As String = "Periodic"
    Public Property GradeName As String
    Public Property AcademicYear As String
    Public Property TermName As String
    Public Property ExamDate As String
    Public Property MaximumScore As Double
    Public Property ExamStatus As String = "Draft"
    Public Property IsActive As Boolean = True
    ''' <summary>
    ''' CreatedAt and UpdatedAt hold the text SQLite writes for CURRENT_TIMESTAMP, which is UTC.
    ''' </summary>
    Public Property CreatedAt As String = String.Empty
    Public Property UpdatedAt As String = String.Empty
End Class

Public NotInheritable Class ExamRepository
    ''' <summary>
    ''' Canonical spellings; NormalizeRequiredChoice matches input case-insensitively and stores
    ''' this spelling, so "quiz" is saved as "Quiz".
    ''' </summary>
    Private Shared ReadOnly AllowedExamTypes As String() = {
        "Periodic",
        "Final",
        "Quiz",
        "Other"
    }

    ''' <summary>
    ''' No transition order is enforced between these statuses; Add and Update accept any of them.
    ''' </summary>
    Private Shared ReadOnly AllowedExamStatuses As String() = {
        "Draft",
        "Ready",
        "Printed",
        "Closed",
        "Archived"
    }

    ''' <summary>
    ''' Private so the class cannot be instantiated; all access goes through the shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns active exams only. The inner join drops any exam whose Subject_ID has no Subjects
    ''' row, but it does not filter on the subject's own Is_Active flag.
    ''' </summary>
    Public Shared Function GetActiveExams() As List(Of ExamRecord)
        Dim exams As New List(Of ExamRecord)()

        Using connection = OMRDatabaseManager.OpenConnection(),
              command = connection.CreateCommand()
            ' The CASE term sorts exams with no date after all dated ones; dated exams then run
            ' newest first by text comparison of Exam_Date, and ties fall back to title ignoring
            ' case.
            command.CommandText =
                "SELECT     e.Exam_ID,     e.Exam_UID,     e.Subject_ID,     e.Exam_Title,     e.Exam_Code,     e.Exam_Type,     e.Grade_Name,     e.Academic_Year,     e.Term_Name,     e.Exam_Date,     e.Maximum_Score,     e.Exam_Status,     e.Is_Active,     e.Created_At,     e.Updated_At,     s.Subject_Name FROM Exams AS e INNER JOIN Subjects AS s     ON s.Subject_ID = e.Subject_ID WHERE e.Is_Active = 1 ORDER BY     CASE         WHEN e.Exam_Date IS NULL THEN 1         ELSE 0     END,     e.Exam_Date DESC,     e.Exam_Title COLLATE NOCASE;"

            Using reader = command.ExecuteReader()
                Do While reader.Read()
                    ' Ordinals follow the SELECT list, with Subject_Name last at 15; changing the
                    ' column list means renumbering these reads.
                    Dim exam As New ExamRecord() With {
                        .ExamID = reader.GetInt32(0),
                        .ExamUID = reader.GetString(1),
                        .SubjectID = reader.GetInt32(2),
                        .ExamTitle = reader.GetString(3),
                        .ExamCode = GetNullableString(reader, 4),
                        .ExamType = reader.GetString(5),
                        .GradeName = GetNullableString(reader, 6),
                        .AcademicYear = GetNullableString(reader, 7),
                        .TermName = GetNullableString(reader, 8),
                        .ExamDate = GetNullableString(reader, 9),
                        .MaximumScore = Convert.ToDouble(reader.GetValue(10), CultureInfo.InvariantCulture),
                        .ExamStatus = reader.GetString(11),
                        .IsActive = reader.GetInt32(12) = 1,
                        .CreatedAt = reader.GetString(13),
                        .UpdatedAt = reader.GetString(14),
                        .SubjectName = reader.GetString(15)
                    }

                    exams.Add(exam)
                Loop
            End Using
        End Using

        Return exams
    End Function

    Public Shared Function AddExam(
        subjectID As Integer,
        examTitle As String,
        examCode As String,
        examType As String,
        gradeName As String,
        academicYear As String,
        termName As String,
        examDate As String,
        maximumScore As Double,
        examStatus As String
    ) As Integer
        ' Observe runs before the block check so the attempt is reported even when it is then
        ' refused; a blocked call throws before any validation or database work.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "Exams.Add")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Exams.Add"
        ) Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' Only checks that the ID is positive; whether the subject exists and is active is checked
        ' later on the insert connection.
        ValidateSubjectID(subjectID)

        Dim normalizedTitle = NormalizeRequiredText(
            examTitle,
            "Exam title is required."
        )
        Dim normalizedCode = NormalizeOptionalText(examCode)
        Dim normalizedType = NormalizeRequiredChoice(
            examType,
            AllowedExamTypes,
            "The selected exam type is invalid."
        )
        Dim normalizedGradeName = NormalizeOptionalText(gradeName)
        Dim normalizedAcademicYear = NormalizeOptionalText(academicYear)
        Dim normalizedTermName = NormalizeOptionalText(termName)
        Dim normalizedExamDate = NormalizeOptionalText(examDate)
        Dim normalizedStatus = NormalizeRequiredChoice(
            examStatus,
            AllowedExamStatuses,
            "The selected exam status is invalid."
        )

        ValidateMaximumScore(maximumScore)

        ' A blank or missing code normalizes to Nothing, which ExamCodeExists reports as not
        ' existing, so any number of exams may have no code.
        If ExamCodeExists(normalizedCode) Then
            Throw New InvalidOperationException(
                "The exam code is already in use."
            )
        End If

        ' The public identifier is generated here rather than by the database, in the 36-character
        ' hyphenated "D" form.
        Dim examUID = Guid.NewGuid().ToString("D")

        Using connection = OMRDatabaseManager.OpenConnection()
            ' Checked on the same connection as the insert; an inactive or missing subject throws
            ' before any row is written.
            EnsureActiveSubjectExists(connection, subjectID)

            Using command = connection.CreateCommand()
                ' Is_Active is fixed at 1 and both timestamps come from the database; RETURNING
                ' hands back the new key in the same statement.
                command.CommandText =
                    "INSERT INTO Exams (     Exam_UID,     Subject_ID,     Exam_Title,     Exam_Code,     Exam_Type,     Grade_Name,     Academic_Year,     Term_Name,     Exam_Date,     Maximum_Score,     Exam_Status,     Is_Active,     Created_At,     Updated_At ) VALUES (     $examUID,     $subjectID,     $examTitle,     $examCode,     $examType,     $gradeName,     $academicYear,     $termName,     $examDate,     $maximumScore,     $examStatus,     1,     CURRENT_TIMESTAMP,     CURRENT_TIMESTAMP ) RETURNING Exam_ID;"

                command.Parameters.AddWithValue("$examUID", examUID)
                command.Parameters.AddWithValue("$subjectID", subjectID)
                command.Parameters.AddWithValue("$examTitle", normalizedTitle)
                ' Optional values that normalized to Nothing are bound as SQL NULL through
                ' ToDatabaseValue.
                command.Parameters.AddWithValue(
                    "$examCode",
                    ToDatabaseValue(normalizedCode)
                )
                command.Parameters.AddWithValue("$examType", normalizedType)
                command.Parameters.AddWithValue(
                    "$gradeName",
                    ToDatabaseValue(normalizedGradeName)
                )
                command.Parameters.AddWithValue(
                    "$academicYear",
                    ToDatabaseValue(normalizedAcademicYear)
                )
                command.Parameters.AddWithValue(
                    "$termName",
                    ToDatabaseValue(normalizedTermName)
                )
                command.Parameters.AddWithValue(
                    "$examDate",
                    ToDatabaseValue(normalizedExamDate)
                )
                command.Parameters.AddWithValue("$maximumScore", maximumScore)
                command.Parameters.AddWithValue("$examStatus", normalizedStatus)

                ' ExecuteScalar yields the first column of the first returned row, which is the
                ' Exam_ID from RETURNING.
                Dim result = command.ExecuteScalar()

                If result Is Nothing OrElse result Is DBNull.Value Then
                    Throw New InvalidOperationException(
                        "The new exam ID could not be retrieved."
                    )
                End If

                Return Convert.ToInt32(result, CultureInfo.InvariantCulture)
            End Using
        End Using
    End Function

    Public Shared Sub UpdateExam(
        examID As Integer,
        subjectID As Integer,
        examTitle As String,
        examCode As String,
        examType As String,
        gradeName As String,
        academicYear As String,
        termName As String,
        examDate As String,
        maximumScore As Double,
        examStatus As String
    )
        ' Same gate as AddExam, reported under the modify kind and the "Exams.Update" name.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting, "Exams.Update")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "Exams.Update"
        ) Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        If examID <= 0 Then
            Throw New ArgumentOutOfRangeException(
                NameOf(examID),
                "The exam ID is invalid."
            )
        End If

        ValidateSubjectID(subjectID)

        Dim normalizedTitle = NormalizeRequiredText(
            examTitle,
            "Exam title is required."
        )
        Dim normalizedCode = NormalizeOptionalText(examCode)
        Dim normalizedType = NormalizeRequiredChoice(
            examType,
            AllowedExamTypes,
            "The selected exam type is invalid."
        )
        Dim normalizedGradeName = NormalizeOptionalText(gradeName)
        Dim normalizedAcademicYear = NormalizeOptionalText(academicYear)
        Dim normalizedTermName = NormalizeOptionalText(termName)
        Dim normalizedExamDate = NormalizeOptionalText(examDate)
        Dim normalizedStatus = NormalizeRequiredChoice(
            examStatus,
            AllowedExamStatuses,
            "The selected exam status is invalid."
        )

        ValidateMaximumScore(maximumScore)

        ' Passing the exam's own ID lets it keep its current code; only a match on a different row
        ' counts as a clash.
        If ExamCodeExists(normalizedCode, examID) Then
            Throw New InvalidOperationException(
                "The exam code is assigned to another exam."
            )
        End If

        Using connection = OMRDatabaseManager.OpenConnection()
            EnsureActiveSubjectExists(connection, subjectID)

            Using command = connection.CreateCommand()
                ' Overwrites every editable column; Exam_UID, Is_Active and Created_At are left
                ' unchanged, and the WHERE clause does not require the exam to be active.
                command.CommandText =
                    "UPDATE Exams SET     Subject_ID = $subjectID,     Exam_Title = $examTitle,     Exam_Code = $examCode,     Exam_Type = $examType,     Grade_Name = $gradeName,     Academic_Year = $academicYear,     Term_Name = $termName,     Exam_Date = $examDate,     Maximum_Score = $maximumScore,     Exam_Status = $examStatus,     Updated_At = CURRENT_TIMESTAMP WHERE Exam_ID = $examID;"

                command.Parameters.AddWithValue("$subjectID", subjectID)
                command.Parameters.AddWithValue("$examTitle", normalizedTitle)
                command.Parameters.AddWithValue(
                    "$examCode",
                    ToDatabaseValue(normalizedCode)
                )
                command.Parameters.AddWithValue("$examType", normalizedType)
                command.Parameters.AddWithValue(
                    "$gradeName",
                    ToDatabaseValue(normalizedGradeName)
                )
                command.Parameters.AddWithValue(
                    "$academicYear",
                    ToDatabaseValue(normalizedAcademicYear)
                )
                command.Parameters.AddWithValue(
                    "$termName",
                    ToDatabaseValue(normalizedTermName)
                )
                command.Parameters.AddWithValue(
                    "$examDate",
                    ToDatabaseValue(normalizedExamDate)
                )
                command.Parameters.AddWithValue("$maximumScore", maximumScore)
                command.Parameters.AddWithValue("$examStatus", normalizedStatus)
                command.Parameters.AddWithValue("$examID", examID)

                ' An affected-row count other than one means no exam has this ID, and that is
                ' reported as not found.
                If command.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException(
                        "The requested exam was not found."
                    )
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Soft delete: the row stays in the table and only drops out of GetActiveExams.
    ''' </summary>
    Public Shared Sub DeactivateExam(examID As Integer)
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "Exams.Deactivate")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "Exams.Deactivate"
        ) Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        If examID <= 0 Then
            Throw New ArgumentOutOfRangeException(
                NameOf(examID),
                "The exam ID is invalid."
            )
        End If

        Using connection = OMRDatabaseManager.OpenConnection(),
              command = connection.CreateCommand()
            ' The Is_Active = 1 condition makes a second call on the same exam match no row, so it
            ' throws instead of silently succeeding.
            command.CommandText =
                "UPDATE Exams SET     Is_Active = 0,     Updated_At = CURRENT_TIMESTAMP WHERE Exam_ID = $examID   AND Is_Active = 1;"

            command.Parameters.AddWithValue("$examID", examID)

            If command.ExecuteNonQuery() <> 1 Then
                Throw New InvalidOperationException(
                    "The exam was not found or is already inactive."
                )
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Public so callers can check a code before submitting; it normalizes the code the same way
    ''' Add and Update do, so surrounding spaces do not affect the match.
    ''' </summary>
    Public Shared Function ExamCodeExists(
        examCode As String,
        Optional excludedExamID As Integer? = Nothing
    ) As Boolean
        Dim normalizedCode = NormalizeOptionalText(examCode)

        ' Returns without touching the database when the code is null, empty or whitespace.
        If normalizedCode Is Nothing Then
            Return False
        End If

        Using connection = OMRDatabaseManager.OpenConnection(),
              command = connection.CreateCommand()

            ' Two query texts are used so the exclusion parameter is bound only when an ID is
            ' given.
            If excludedExamID.HasValue Then
                command.CommandText =
                    "SELECT EXISTS (     SELECT 1     FROM Exams     WHERE Exam_Code = $examCode       AND Exam_ID <> $excludedExamID );"

                command.Parameters.AddWithValue(
                    "$excludedExamID",
                    excludedExamID.Value
                )
            Else
                command.CommandText =
                    "SELECT EXISTS (     SELECT 1     FROM Exams     WHERE Exam_Code = $examCode );"
            End If

            command.Parameters.AddWithValue("$examCode", normalizedCode)

            Dim result = command.ExecuteScalar()

            ' SELECT EXISTS returns 0 or 1, so comparing with 1 gives the Boolean result.
            Return Convert.ToInt32(
                result,
                CultureInfo.InvariantCulture) = 1
        End Using
    End Function

    ''' <summary>
    ''' Range check only; a positive ID for a missing subject passes here and is caught by
    ''' EnsureActiveSubjectExists.
    ''' </summary>
    Private Shared Sub ValidateSubjectID(subjectID As Integer)
        If subjectID <= 0 Then
            Throw New ArgumentOutOfRangeException(
                NameOf(subjectID),
                "The subject ID is invalid."
            )
        End If
    End Sub

    ''' <summary>
    ''' Takes the caller's open connection rather than opening its own, so the check runs on the
    ''' connection used for the write that follows.
    ''' </summary>
    Private Shared Sub EnsureActiveSubjectExists(
        connection As SqliteConnection,
        subjectID As Integer
    )
        Using command = connection.CreateCommand()
            command.CommandText =
                "SELECT EXISTS (     SELECT 1     FROM Subjects     WHERE Subject_ID = $subjectID       AND Is_Active = 1 );"

            command.Parameters.AddWithValue("$subjectID", subjectID)

            Dim subjectExists As Boolean =
                Convert.ToInt32(
                    command.ExecuteScalar(),
                    CultureInfo.InvariantCulture
                ) = 1

            If Not subjectExists Then
                Throw New InvalidOperationException(
                    "The selected subject was not found or is inactive."
                )
            End If
        End Using
    End Sub

    Private Shared Sub ValidateMaximumScore(maximumScore As Double)
        ' NaN needs its own test because NaN < 0.0 is false; zero is allowed, so 0 passes while
        ' -0.5 and positive infinity throw.
        If Double.IsNaN(maximumScore) OrElse
           Double.IsInfinity(maximumScore) OrElse
           maximumScore < 0.0 Then
            Throw New ArgumentOutOfRangeException(
                NameOf(maximumScore),
                "Maximum score must be a valid value " &
                "greater than or equal to zero."
            )
        End If
    End Sub

    ''' <summary>
    ''' A null value is treated as empty, so "  Math  " returns "Math", while Nothing or "   "
    ''' throws ArgumentException with the given message.
    ''' </summary>
    Private Shared Function NormalizeRequiredText(
        value As String,
        errorMessage As String
    ) As String
        Dim normalizedValue = If(value, String.Empty).Trim()

        If normalizedValue.Length = 0 Then
            Throw New ArgumentException(errorMessage)
        End If

        Return normalizedValue
    End Function

    ''' <summary>
    ''' Maps null, empty and whitespace-only input to Nothing so these values are stored as NULL
    ''' rather than as empty strings.
    ''' </summary>
    Private Shared Function NormalizeOptionalText(
        value As String
    ) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Trims, then compares against the allowed list ignoring case and returns the list's spelling,
    ''' for example " final " gives "Final".
    ''' </summary>
    Private Shared Function NormalizeRequiredChoice(
        value As String,
        allowedValues As IEnumerable(Of String),
        errorMessage As String
    ) As String
        Dim normalizedValue = NormalizeRequiredText(
            value,
            errorMessage
        )

        For Each allowedValue In allowedValues
            If String.Equals(
                normalizedValue,
                allowedValue,
                StringComparison.OrdinalIgnoreCase
            ) Then
                Return allowedValue
            End If
        Next

        ' Reached when no allowed value matches; the same message is used for an empty value and
        ' an unknown value.
        Throw New ArgumentException(errorMessage)
    End Function

    ''' <summary>
    ''' Converts Nothing to DBNull.Value so the parameter binds as SQL NULL; any other string passes
    ''' through unchanged.
    ''' </summary>
    Private Shared Function ToDatabaseValue(
        value As String
    ) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If

        Return value
    End Function

    ''' <summary>
    ''' Reverse of ToDatabaseValue on the read side: a NULL column comes back as Nothing instead of
    ''' making GetString fail.
    ''' </summary>
    Private Shared Function GetNullableString(
        reader As SqliteDataReader,
        ordinal As Integer
    ) As String
        If reader.IsDBNull(ordinal) Then
            Return Nothing
        End If

        Return reader.GetString(ordinal)
    End Function
End Class
