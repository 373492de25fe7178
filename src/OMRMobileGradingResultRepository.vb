' Receives grading results posted as JSON by a scanning app and keeps them in a SQLite inbox
' table, with one row per result UID. SaveIncomingResultJson trims the body and passes a licence
' gate. StoreIncomingResultJson then parses the body, reads each field by trying several
' alternative property names at the top level and in nested "summary" and "student" objects, and
' inserts or updates the row inside one transaction. EnsureInboxTable creates the table and its
' indexes on demand, and both the write path and GetReceivedResults call it before touching the
' table.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Data.Sqlite

''' <summary>
''' Stores correction results received from smart scanners/apps.
''' The laptop app does not calculate correction; it only receives and stores
''' the final result produced by the scanning/grading application.
''' </summary>
Public NotInheritable Class OMRMobileGradingResultRepository

    ''' <summary>
    ''' Used only as the "storage" value in the acknowledgement JSON. The SQL statements spell out
    ''' the table name themselves, so renaming the table means changing both places.
    ''' </summary>
    Private Const InboxTableName As String = "MobileGradingResultInbox"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null or whitespace-only body becomes an empty string and is rejected with
    ''' ArgumentException before anything else runs. The licence gate comes next, so a blocked call
    ''' throws InvalidOperationException carrying the monitor's explanation and never parses the
    ''' body or opens the database.
    ''' </summary>
    Public Shared Function SaveIncomingResultJson(rawJson As String) As String
        Dim safeJson As String = (If(rawJson, String.Empty)).Trim()

        If safeJson.Length = 0 Then
            Throw New ArgumentException("The grading result JSON body is empty.")
        End If

        ' The operation is reported to the monitor first and only then checked for blocking, both
        ' under the same kind and the same "MobileResults.ReceiveAndSave" label.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.SyncGradingResults, "MobileResults.ReceiveAndSave")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SyncGradingResults, "MobileResults.ReceiveAndSave") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Return StoreIncomingResultJson(safeJson)
    End Function

    ''' <summary>
    ''' The part of SaveIncomingResultJson behind the licence check: parses the trimmed, non-empty
    ''' body and writes it to the inbox.
    ''' </summary>
    Friend Shared Function StoreIncomingResultJson(safeJson As String) As String
        ' Malformed JSON makes Parse throw before any database work. Every JsonElement read below
        ' belongs to this document, so all reading must happen inside this Using block.
        Using document As JsonDocument = JsonDocument.Parse(safeJson)
            If document.RootElement.ValueKind <> JsonValueKind.Object Then
                Throw New ArgumentException("The grading result JSON must be an object.")
            End If

            Dim root As JsonElement = document.RootElement
            ' ReadObject returns a default element when the property is missing or is not an
            ' object. All readers below treat such an element as having no properties, so an
            ' absent "summary" or "student" just yields empty strings and zeros.
            Dim summary As JsonElement = ReadObject(root, "summary")
            Dim student As JsonElement = ReadObject(root, "student")

            ' Names are tried in order and the first usable value wins. The UID is the upsert key:
            ' a resend with the same UID overwrites the earlier row, while a body without one gets
            ' a fresh GUID and therefore always inserts a new row.
            Dim resultUid As String = ReadString(root, "resultUid", "resultUID", "resultId")
            If String.IsNullOrWhiteSpace(resultUid) Then
                resultUid = Guid.NewGuid().ToString("D")
            End If

            Dim packageId As String = ReadString(root, "packageId", "gradingPackageId", "packageFingerprint", "templateUid", "templateId")
            ' Student identity is looked up in the nested "student" object first and only then at
            ' the top level. The QR payload below is looked up in the reverse order, top level
            ' first.
            Dim studentId As String = ReadString(student, "id", "studentId", "studentUID", "uid")
            If String.IsNullOrWhiteSpace(studentId) Then
                studentId = ReadString(root, "studentId", "studentUID")
            End If

            Dim studentName As String = ReadString(student, "name", "studentName", "fullName")
            If String.IsNullOrWhiteSpace(studentName) Then
                studentName = ReadString(root, "studentName", "studentFullName")
            End If

            Dim qrPayload As String = ReadString(root, "qrPayload", "rawQrText", "studentQrText")
            If String.IsNullOrWhiteSpace(qrPayload) Then
                qrPayload = ReadString(student, "qrPayload", "rawQrText")
            End If

            ' Each count is searched under all its names at the top level before the summary
            ' object is consulted. It is then truncated to a whole number and floored at zero, so
            ' "correct": "17.8" gives 17 and "blank": -2 gives 0.
            Dim totalQuestions As Integer = ReadInteger(root, summary, "total", "totalQuestions", "totalRows")
            Dim correctCount As Integer = ReadInteger(root, summary, "correct", "correctCount", "correctRows")
            Dim incorrectCount As Integer = ReadInteger(root, summary, "wrong", "wrongCount", "incorrect", "incorrectCount", "wrongRows")
            Dim blankCount As Integer = ReadInteger(root, summary, "blank", "blankCount", "blankRows")
            Dim multipleMarkCount As Integer = ReadInteger(root, summary, "multiple", "multipleMarkCount", "multipleMarks", "ambiguous", "ambiguousRows")
            Dim reviewCount As Integer = ReadInteger(root, summary, "review", "reviewCount", "reviewRows")
            ' Scores use the same top-level-then-summary search and zero floor, but keep their
            ' fractions. A missing score is stored as 0.
            Dim maximumScore As Double = ReadDouble(root, summary, "maximumScore", "maxScore")
            Dim obtainedScore As Double = ReadDouble(root, summary, "obtainedScore", "score", "earnedScore")
            Dim scorePercentage As Double? = ReadNullableDouble(root, summary, "percentage", "scorePercentage", "percent")

            ' Only when no percentage was sent is it derived as correct over total: 18 correct of
            ' 24 gives 75.0. With a zero or missing total it stays empty and is stored as NULL. A
            ' percentage that was sent is kept, apart from the zero floor, even if it disagrees
            ' with the counts.
            If Not scorePercentage.HasValue AndAlso totalQuestions > 0 Then
                scorePercentage = (correctCount * 100.0R) / totalQuestions
            End If

            ' The answers are copied as raw JSON text and not checked. Any present value is kept,
            ' so a JSON null arrives as the text "null"; only a missing property gives "[]".
            Dim answersJson As String = ReadRawJson(root, "answers", "questionResults", "answerResults")
            If String.IsNullOrWhiteSpace(answersJson) Then
                answersJson = "[]"
            End If

            Dim deviceId As String = ReadString(root, "deviceId", "correctionDeviceId")
            Dim appVersion As String = ReadString(root, "appVersion", "correctionAppVersion")
            Dim algorithmVersion As String = ReadString(root, "algorithmVersion", "correctionAlgorithmVersion", "engineVersion")

            ' Table creation runs outside the transaction. The lookup and the write share one
            ' transaction, so the existence check and the insert or update commit together. If
            ' either throws, disposing the uncommitted transaction leaves nothing written.
            Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
                EnsureInboxTable(connection)

                Using transaction As SqliteTransaction = connection.BeginTransaction()
                    ' Zero means no row with this UID exists yet. AUTOINCREMENT IDs start at 1, so
                    ' 0 cannot be a real row.
                    Dim existingId As Long = FindExistingResultId(connection, transaction, resultUid)

                    If existingId > 0 Then
                        UpdateExistingResult(connection, transaction, existingId, packageId, studentId, studentName, qrPayload,
                                             totalQuestions, correctCount, incorrectCount, blankCount, multipleMarkCount, reviewCount,
                                             maximumScore, obtainedScore, scorePercentage, answersJson, deviceId, appVersion, algorithmVersion, safeJson)
                    Else
                        InsertNewResult(connection, transaction, resultUid, packageId, studentId, studentName, qrPayload,
                                        totalQuestions, correctCount, incorrectCount, blankCount, multipleMarkCount, reviewCount,
                                        maximumScore, obtainedScore, scorePercentage, answersJson, deviceId, appVersion, algorithmVersion, safeJson)
                    End If

                    transaction.Commit()
                End Using
            End Using

            ' The acknowledgement is built only after the commit succeeds. Its lower-case property
            ' names come from the anonymous type, and the UID echoed back is the one stored,
            ' including a generated GUID.
            Return JsonSerializer.Serialize(New With {
                .success = True,
                .stored = True,
                .resultUid = resultUid,
                .storage = InboxTableName,
                .message = "Grading result received and stored."
             })
        End Using
    End Function
    ''' <summary>
    ''' Loads every inbox row at once, with no filtering or paging. An empty table, including one
    ''' just created by the call below, gives an empty list.
    ''' </summary>
    Public Shared Function GetReceivedResults() As List(Of MobileGradingResultInboxRow)
        Dim rows As New List(Of MobileGradingResultInboxRow)()

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            EnsureInboxTable(connection)

            Using command As SqliteCommand = connection.CreateCommand()
                ' Each field below is read by position, so the column order here must match those
                ' ordinals. Rows come newest first by parsed receive time, and the larger ID
                ' breaks ties, since CURRENT_TIMESTAMP only has one-second resolution.
                command.CommandText =
                    "SELECT Mobile_Result_ID, Result_UID, Package_ID, Student_ID_Text, Student_Name_Text, " &
                    "QR_Payload, Total_Questions, Correct_Count, Incorrect_Count, Blank_Count, Multiple_Mark_Count, " &
                    "Review_Count, Maximum_Score, Obtained_Score, Score_Percentage, Answers_JSON, Raw_Result_JSON, " &
                    "Correction_Device_ID, Correction_App_Version, Correction_Algorithm_Version, Result_Status, " &
                    "Received_At, Updated_At " &
                    "FROM MobileGradingResultInbox " &
                    "ORDER BY datetime(Received_At) DESC, Mobile_Result_ID DESC;"

                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' NULL columns come back as empty strings, zeros or Nothing through the
                        ' ReadInbox helpers. A stored NULL device ID therefore looks the same to
                        ' callers as an empty one.
                        rows.Add(New MobileGradingResultInboxRow With {
                        .MobileResultId = ReadInboxInt64(reader, 0),
                        .ResultUid = ReadInboxString(reader, 1),
                        .PackageId = ReadInboxString(reader, 2),
                        .StudentId = ReadInboxString(reader, 3),
                        .StudentName = ReadInboxString(reader, 4),
                        .QrPayload = ReadInboxString(reader, 5),
                        .TotalQuestions = ReadInboxInt64(reader, 6),
                        .CorrectCount = ReadInboxInt64(reader, 7),
                        .IncorrectCount = ReadInboxInt64(reader, 8),
                        .BlankCount = ReadInboxInt64(reader, 9),
                        .MultipleMarkCount = ReadInboxInt64(reader, 10),
                        .ReviewCount = ReadInboxInt64(reader, 11),
                        .MaximumScore = ReadInboxDouble(reader, 12),
                        .ObtainedScore = ReadInboxDouble(reader, 13),
                        .ScorePercentage = ReadInboxNullableDouble(reader, 14),
                        .AnswersJson = ReadInboxString(reader, 15),
                        .RawResultJson = ReadInboxString(reader, 16),
                        .DeviceId = ReadInboxString(reader, 17),
                        .AppVersion = ReadInboxString(reader, 18),
                        .AlgorithmVersion = ReadInboxString(reader, 19),
                        .ResultStatus = ReadInboxString(reader, 20),
                        .ReceivedAt = ReadInboxString(reader, 21),
                        .UpdatedAt = ReadInboxString(reader, 22)
                    })
                    End While
                End Using
            End Using
        End Using

        Return rows
    End Function


    ''' <summary>
    ''' Runs on every save and every read. Because of IF NOT EXISTS it does nothing once the table
    ''' and indexes exist, so editing this statement never alters the columns of an existing table.
    ''' The UNIQUE Result_UID backs the upsert. Score_Percentage and the three Correction_ columns
    ''' are the only nullable ones.
    ''' </summary>
    Private Shared Sub EnsureInboxTable(connection As SqliteConnection)
        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "CREATE TABLE IF NOT EXISTS MobileGradingResultInbox (" &
                "Mobile_Result_ID INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "Result_UID TEXT NOT NULL UNIQUE, " &
                "Package_ID TEXT NOT NULL DEFAULT '', " &
                "Student_ID_Text TEXT NOT NULL DEFAULT '', " &
                "Student_Name_Text TEXT NOT NULL DEFAULT '', " &
                "QR_Payload TEXT NOT NULL DEFAULT '', " &
                "Total_Questions INTEGER NOT NULL DEFAULT 0, " &
                "Correct_Count INTEGER NOT NULL DEFAULT 0, " &
                "Incorrect_Count INTEGER NOT NULL DEFAULT 0, " &
                "Blank_Count INTEGER NOT NULL DEFAULT 0, " &
                "Multiple_Mark_Count INTEGER NOT NULL DEFAULT 0, " &
                "Review_Count INTEGER NOT NULL DEFAULT 0, " &
                "Maximum_Score REAL NOT NULL DEFAULT 0, " &
                "Obtained_Score REAL NOT NULL DEFAULT 0, " &
                "Score_Percentage REAL, " &
                "Answers_JSON TEXT NOT NULL DEFAULT '[]', " &
                "Raw_Result_JSON TEXT NOT NULL DEFAULT '{}', " &
                "Correction_Device_ID TEXT, " &
                "Correction_App_Version TEXT, " &
                "Correction_Algorithm_Version TEXT, " &
                "Result_Status TEXT NOT NULL DEFAULT 'Received', " &
                "Received_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, " &
                "Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP);" &
                "CREATE INDEX IF NOT EXISTS IX_MobileGradingResultInbox_Package ON MobileGradingResultInbox(Package_ID);" &
                "CREATE INDEX IF NOT EXISTS IX_MobileGradingResultInbox_Student ON MobileGradingResultInbox(Student_ID_Text);"
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function FindExistingResultId(connection As SqliteConnection, transaction As SqliteTransaction, resultUid As String) As Long
        Using command As SqliteCommand = connection.CreateCommand()
            ' Microsoft.Data.Sqlite refuses to run a command on a connection that has a pending
            ' transaction unless the command is enlisted in it. The same assignment is needed in
            ' the update and insert commands.
            command.Transaction = transaction
            command.CommandText = "SELECT Mobile_Result_ID FROM MobileGradingResultInbox WHERE Result_UID = $resultUid LIMIT 1;"
            command.Parameters.AddWithValue("$resultUid", resultUid)

            Dim value As Object = command.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then Return 0
            Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every data column of the row with the new submission, resets Result_Status to
    ''' 'Received' and refreshes Updated_At. Result_UID and Received_At are left unchanged, so the
    ''' row keeps its original place in the receive-time ordering.
    ''' </summary>
    Private Shared Sub UpdateExistingResult(connection As SqliteConnection,
                                           transaction As SqliteTransaction,
                                           existingId As Long,
                                           packageId As String,
                                           studentId As String,
                                           studentName As String,
                                           qrPayload As String,
                                           totalQuestions As Integer,
                                           correctCount As Integer,
                                           incorrectCount As Integer,
                                           blankCount As Integer,
                                           multipleMarkCount As Integer,
                                           reviewCount As Integer,
                                           maximumScore As Double,
                                           obtainedScore As Double,
                                           scorePercentage As Double?,
                                           answersJson As String,
                                           deviceId As String,
                                           appVersion As String,
                                           algorithmVersion As String,
                                           rawJson As String)
        Using command As SqliteCommand = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
                "UPDATE MobileGradingResultInbox SET " &
                "Package_ID = $packageId, " &
                "Student_ID_Text = $studentId, " &
                "Student_Name_Text = $studentName, " &
                "QR_Payload = $qrPayload, " &
                "Total_Questions = $totalQuestions, " &
                "Correct_Count = $correctCount, " &
                "Incorrect_Count = $incorrectCount, " &
                "Blank_Count = $blankCount, " &
                "Multiple_Mark_Count = $multipleMarkCount, " &
                "Review_Count = $reviewCount, " &
                "Maximum_Score = $maximumScore, " &
                "Obtained_Score = $obtainedScore, " &
                "Score_Percentage = $scorePercentage, " &
                "Answers_JSON = $answersJson, " &
                "Raw_Result_JSON = $rawJson, " &
                "Correction_Device_ID = $deviceId, " &
                "Correction_App_Version = $appVersion, " &
                "Correction_Algorithm_Version = $algorithmVersion, " &
                "Result_Status = 'Received', " &
                "Updated_At = CURRENT_TIMESTAMP " &
                "WHERE Mobile_Result_ID = $existingId;"
            ' The shared values come from AddResultParameters. Only the row key is added here; the
            ' insert adds the UID instead.
            AddResultParameters(command, packageId, studentId, studentName, qrPayload, totalQuestions, correctCount, incorrectCount, blankCount, multipleMarkCount, reviewCount, maximumScore, obtainedScore, scorePercentage, answersJson, deviceId, appVersion, algorithmVersion, rawJson)
            command.Parameters.AddWithValue("$existingId", existingId)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Columns not listed, such as Result_Status, Received_At and Updated_At, take their table
    ''' defaults. A second row with the same UID would break the UNIQUE constraint, which the lookup
    ''' done beforehand in the same transaction avoids.
    ''' </summary>
    Private Shared Sub InsertNewResult(connection As SqliteConnection,
                                       transaction As SqliteTransaction,
                                       resultUid As String,
                                       packageId As String,
                                       studentId As String,
                                       studentName As String,
                                       qrPayload As String,
                                       totalQuestions As Integer,
                                       correctCount As Integer,
                                       incorrectCount As Integer,
                                       blankCount As Integer,
                                       multipleMarkCount As Integer,
                                       reviewCount As Integer,
                                       maximumScore As Double,
                                       obtainedScore As Double,
                                       scorePercentage As Double?,
                                       answersJson As String,
                                       deviceId As String,
                                       appVersion As String,
                                       algorithmVersion As String,
                                       rawJson As String)
        Using command As SqliteCommand = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
                "INSERT INTO MobileGradingResultInbox (" &
                "Result_UID, Package_ID, Student_ID_Text, Student_Name_Text, QR_Payload, " &
                "Total_Questions, Correct_Count, Incorrect_Count, Blank_Count, Multiple_Mark_Count, Review_Count, " &
                "Maximum_Score, Obtained_Score, Score_Percentage, Answers_JSON, Raw_Result_JSON, " &
                "Correction_Device_ID, Correction_App_Version, Correction_Algorithm_Version) VALUES (" &
                "$resultUid, $packageId, $studentId, $studentName, $qrPayload, " &
                "$totalQuestions, $correctCount, $incorrectCount, $blankCount, $multipleMarkCount, $reviewCount, " &
                "$maximumScore, $obtainedScore, $scorePercentage, $answersJson, $rawJson, " &
                "$deviceId, $appVersion, $algorithmVersion);"
            command.Parameters.AddWithValue("$resultUid", resultUid)
            AddResultParameters(command, packageId, studentId, studentName, qrPayload, totalQuestions, correctCount, incorrectCount, blankCount, multipleMarkCount, reviewCount, maximumScore, obtainedScore, scorePercentage, answersJson, deviceId, appVersion, algorithmVersion, rawJson)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Binds the eighteen values common to the insert and the update, so both statements must keep
    ''' using these exact parameter names.
    ''' </summary>
    Private Shared Sub AddResultParameters(command As SqliteCommand,
                                           packageId As String,
                                           studentId As String,
                                           studentName As String,
                                           qrPayload As String,
                                           totalQuestions As Integer,
                                           correctCount As Integer,
                                           incorrectCount As Integer,
                                           blankCount As Integer,
                                           multipleMarkCount As Integer,
                                           reviewCount As Integer,
                                           maximumScore As Double,
                                           obtainedScore As Double,
                                           scorePercentage As Double?,
                                           answersJson As String,
                                           deviceId As String,
                                           appVersion As String,
                                           algorithmVersion As String,
                                           rawJson As String)
        ' Null strings become empty text to satisfy the NOT NULL columns.
        command.Parameters.AddWithValue("$packageId", If(packageId, String.Empty))
        command.Parameters.AddWithValue("$studentId", If(studentId, String.Empty))
        command.Parameters.AddWithValue("$studentName", If(studentName, String.Empty))
        command.Parameters.AddWithValue("$qrPayload", If(qrPayload, String.Empty))
        command.Parameters.AddWithValue("$totalQuestions", totalQuestions)
        command.Parameters.AddWithValue("$correctCount", correctCount)
        command.Parameters.AddWithValue("$incorrectCount", incorrectCount)
        command.Parameters.AddWithValue("$blankCount", blankCount)
        command.Parameters.AddWithValue("$multipleMarkCount", multipleMarkCount)
        command.Parameters.AddWithValue("$reviewCount", reviewCount)
        command.Parameters.AddWithValue("$maximumScore", maximumScore)
        command.Parameters.AddWithValue("$obtainedScore", obtainedScore)
        ' A missing percentage is bound as DBNull.Value so the nullable column stores SQL NULL
        ' rather than 0.
        command.Parameters.AddWithValue("$scorePercentage", If(scorePercentage.HasValue, CType(scorePercentage.Value, Object), DBNull.Value))
        command.Parameters.AddWithValue("$answersJson", If(answersJson, "[]"))
        ' Blank or whitespace device, app and algorithm values are stored as NULL, unlike the
        ' student fields, which store empty text.
        command.Parameters.AddWithValue("$deviceId", If(Not String.IsNullOrWhiteSpace(deviceId), CObj(deviceId), DBNull.Value))
        command.Parameters.AddWithValue("$appVersion", If(Not String.IsNullOrWhiteSpace(appVersion), CObj(appVersion), DBNull.Value))
        command.Parameters.AddWithValue("$algorithmVersion", If(Not String.IsNullOrWhiteSpace(algorithmVersion), CObj(algorithmVersion), DBNull.Value))
        ' This is the trimmed request body, so it keeps the whole submission, including fields
        ' that this class does not map to columns.
        command.Parameters.AddWithValue("$rawJson", If(rawJson, "{}"))
    End Sub

    ''' <summary>
    ''' Returns a default JsonElement, whose kind is Undefined, when the property is missing or
    ''' holds an array, string, number or null.
    ''' </summary>
    Private Shared Function ReadObject(root As JsonElement, propertyName As String) As JsonElement
        Dim child As JsonElement

        If root.ValueKind = JsonValueKind.Object AndAlso root.TryGetProperty(propertyName, child) AndAlso child.ValueKind = JsonValueKind.Object Then
            Return child
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first listed property whose value is neither null nor undefined. Strings are
    ''' trimmed, while numbers, booleans, arrays and objects come back as their JSON text, so "id":
    ''' 42 yields "42". A property holding null is skipped in favour of the next name, and finding
    ''' none gives an empty string.
    ''' </summary>
    Private Shared Function ReadString(root As JsonElement, ParamArray propertyNames() As String) As String
        If root.ValueKind <> JsonValueKind.Object Then Return String.Empty

        For Each propertyName In propertyNames
            Dim child As JsonElement

            If root.TryGetProperty(propertyName, child) Then
                If child.ValueKind = JsonValueKind.String Then
                    Return If(child.GetString(), String.Empty).Trim()
                ElseIf child.ValueKind <> JsonValueKind.Null AndAlso child.ValueKind <> JsonValueKind.Undefined Then
                    Return child.ToString().Trim()
                End If
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' The top-level element wins whenever any listed name matches there, even a later name in the
    ''' list. For example, top-level "correctRows": 5 beats summary "correct": 9 and gives 5.
    ''' </summary>
    Private Shared Function ReadInteger(root As JsonElement, summary As JsonElement, ParamArray propertyNames() As String) As Integer
        Dim value As Integer

        If TryReadInteger(root, propertyNames, value) Then
            Return Math.Max(0, value)
        End If

        If TryReadInteger(summary, propertyNames, value) Then
            Return Math.Max(0, value)
        End If

        Return 0
    End Function

    Private Shared Function ReadDouble(root As JsonElement, summary As JsonElement, ParamArray propertyNames() As String) As Double
        Dim value As Double

        If TryReadDouble(root, propertyNames, value) Then
            Return Math.Max(0R, value)
        End If

        If TryReadDouble(summary, propertyNames, value) Then
            Return Math.Max(0R, value)
        End If

        Return 0R
    End Function

    ''' <summary>
    ''' Unlike ReadDouble, this keeps absence apart from zero: it returns Nothing only when no name
    ''' matches in either object, which lets the caller derive the percentage. A percentage sent as
    ''' 0 stays 0.
    ''' </summary>
    Private Shared Function ReadNullableDouble(root As JsonElement, summary As JsonElement, ParamArray propertyNames() As String) As Double?
        Dim value As Double

        If TryReadDouble(root, propertyNames, value) OrElse TryReadDouble(summary, propertyNames, value) Then
            Return Math.Max(0R, value)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The first present name wins whatever its value kind, and its exact source text is returned.
    ''' Only the given element is searched, never the summary.
    ''' </summary>
    Private Shared Function ReadRawJson(root As JsonElement, ParamArray propertyNames() As String) As String
        If root.ValueKind <> JsonValueKind.Object Then Return String.Empty

        For Each propertyName In propertyNames
            Dim child As JsonElement

            If root.TryGetProperty(propertyName, child) Then
                Return child.GetRawText()
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Goes through the double reader, so 12, 12.0, "12" and "12.9" are all accepted. Truncation
    ''' drops the fraction toward zero. A value outside the Integer range makes CInt throw
    ''' OverflowException, which ends the save before the database is opened.
    ''' </summary>
    Private Shared Function TryReadInteger(source As JsonElement, propertyNames() As String, ByRef result As Integer) As Boolean
        Dim doubleValue As Double

        If Not TryReadDouble(source, propertyNames, doubleValue) Then
            result = 0
            Return False
        End If

        result = CInt(Math.Truncate(doubleValue))
        Return True
    End Function

    ''' <summary>
    ''' Only JSON numbers and numeric strings in invariant format count. A property with another
    ''' kind, or an unparsable string, does not end the search: "total": "n/a" followed by
    ''' "totalQuestions": 30 gives 30. NumberStyles.Float allows a sign, a decimal point and an
    ''' exponent but no thousands separator, so "1,000" is not accepted.
    ''' </summary>
    Private Shared Function TryReadDouble(source As JsonElement, propertyNames() As String, ByRef result As Double) As Boolean
        result = 0R

        If source.ValueKind <> JsonValueKind.Object Then Return False

        For Each propertyName In propertyNames
            Dim child As JsonElement

            If source.TryGetProperty(propertyName, child) Then
                If child.ValueKind = JsonValueKind.Number AndAlso child.TryGetDouble(result) Then
                    Return True
                End If

                If child.ValueKind = JsonValueKind.String AndAlso Double.TryParse(child.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Each ReadInbox helper maps a database NULL to a neutral value and converts everything else
    ''' with the invariant culture, so the results don't depend on the machine's locale.
    ''' </summary>
    Private Shared Function ReadInboxString(reader As SqliteDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return String.Empty
        Return Convert.ToString(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadInboxInt64(reader As SqliteDataReader, ordinal As Integer) As Long
        If reader.IsDBNull(ordinal) Then Return 0
        Return Convert.ToInt64(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ReadInboxDouble(reader As SqliteDataReader, ordinal As Integer) As Double
        If reader.IsDBNull(ordinal) Then Return 0.0R
        Return Convert.ToDouble(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Keeps NULL apart from 0. A result sent with neither a percentage nor a total reads back as
    ''' Nothing.
    ''' </summary>
    Private Shared Function ReadInboxNullableDouble(reader As SqliteDataReader, ordinal As Integer) As Double?
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return Convert.ToDouble(reader.GetValue(ordinal), CultureInfo.InvariantCulture)
    End Function
End Class
