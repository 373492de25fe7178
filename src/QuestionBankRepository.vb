' Wraps a SQLite question-bank database behind shared methods. They open and upgrade the schema,
' read lookup lists, search, load and save questions with their options, parts and allowed
' periods, import JSON batches, delete or archive, and build answer keys. Every public data method
' opens its own connection through OpenConnection, so the schema upgrade and version check run on
' each call before any query. Writes run in one transaction per call. ValidateQuestionData runs
' before anything is written, options are inserted before parts so correct-option links can be
' resolved, and a failure rolls back the whole save or batch.
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' All members are Shared and the constructor is private, so the class is never instantiated. Its
''' nested classes are the data shapes passed in and out of its methods.
''' </summary>
Public NotInheritable Class QuestionBankRepository
    ''' <summary>
    ''' ValidateSchema rejects any database whose DatabaseSchema row reports a lower version.
    ''' EnsureSchemaUpToDate writes exactly this number after upgrading, so raising it needs a
    ''' matching upgrade step or every open will fail.
    ''' </summary>
    Public Const RequiredSchemaVersion As Integer = 3

    Private Sub New()
    End Sub

    Public Shared Function GetDatabasePath() As String
        Return OMRUserStorage.DatabasePath("QuestionBank.db")
    End Function

    ''' <summary>
    ''' Builds an ordered list of full paths with no duplicates. The comparison ignores case, so two
    ''' spellings of one path count once. Blank paths, and paths that GetFullPath rejects, are
    ''' skipped without error. Only GetDatabasePath feeds it, so the list holds at most one entry.
    ''' It is empty when path resolution throws, and LoadQuestionForDocument then returns Nothing.
    ''' </summary>
    Private Shared Function GetDatabasePathCandidates() As List(Of String)
        Dim candidates As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim addCandidate As Action(Of String) = Sub(candidate)
                                                    If String.IsNullOrWhiteSpace(candidate) Then Return

                                                    Dim normalized As String
                                                    Try
                                                        normalized = IO.Path.GetFullPath(candidate)
                                                    Catch
                                                        Return
                                                    End Try

                                                    ' HashSet.Add returns False for a path already seen,
                                                    ' so each path keeps the position of its first
                                                    ' appearance.
                                                    If seen.Add(normalized) Then
                                                        candidates.Add(normalized)
                                                    End If
                                                End Sub

        ' A failure to resolve the database path is swallowed here, so the caller gets an empty
        ' list rather than an exception.
        Try
            addCandidate(GetDatabasePath())
        Catch
        End Try

        Return candidates
    End Function

    ''' <summary>
    ''' Calls EnsureDatabase for the file before opening it. The returned connection is already
    ''' upgraded and validated, and the caller owns it and must dispose it.
    ''' </summary>
    Public Shared Function OpenConnection() As SqliteConnection
        OMRUserStorage.EnsureDatabase("QuestionBank.db", Nothing)
        Return OpenConnectionAtPath(GetDatabasePath())
    End Function

    ''' <summary>
    ''' Fails with FileNotFoundException before touching SQLite when the path is blank or no file
    ''' exists there. This gives a clearer message than the open error that Mode=ReadWrite would
    ''' raise, since that mode never creates a missing file.
    ''' </summary>
    Private Shared Function OpenConnectionAtPath(databasePath As String) As SqliteConnection
        If String.IsNullOrWhiteSpace(databasePath) OrElse Not IO.File.Exists(databasePath) Then
            Throw New IO.FileNotFoundException("QuestionBank.db was not found. Place it beside the main OMR database.", databasePath)
        End If

        Dim connection As New SqliteConnection("Data Source=" & databasePath & ";Mode=ReadWrite;Cache=Shared")
        Try
            connection.Open()
            Using cmd = connection.CreateCommand()
                ' foreign_keys and busy_timeout are per-connection settings in SQLite, so they
                ' must be set on every open. The timeout makes a locked database wait up to 5000
                ' milliseconds before reporting busy.
                cmd.CommandText = "PRAGMA foreign_keys = ON;"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "PRAGMA busy_timeout = 5000;"
                cmd.ExecuteNonQuery()
            End Using
            ' The upgrade runs before the version check on purpose: a version-2 file passes only
            ' after EnsureSchemaUpToDate has stamped it as 3.
            EnsureSchemaUpToDate(connection)
            ValidateSchema(connection)
            Return connection
        Catch
            connection.Dispose()
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Reads the version from the DatabaseSchema row with ID 1 and type QuestionBank; a missing row
    ''' or NULL means the file is not a question bank. Versions below 2 are refused. The JSON column
    ''' is added whenever it is missing. If the file is already version 3 and has both answer
    ''' columns, the method stops there. Otherwise a transaction adds the missing answer columns,
    ''' backfills them, rebuilds the view and stamps version 3.
    ''' </summary>
    Private Shared Sub EnsureSchemaUpToDate(connection As SqliteConnection)
        Dim schemaVersion As Integer
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Schema_Version FROM DatabaseSchema WHERE Schema_ID = 1 AND Database_Type = 'QuestionBank' LIMIT 1;"
            Dim value = cmd.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                Throw New InvalidOperationException("The selected database is not a valid Question Bank database.")
            End If
            ' SQLite hands integers back as Int64, so Convert.ToInt32 is used instead of a direct
            ' cast.
            schemaVersion = Convert.ToInt32(value, CultureInfo.InvariantCulture)
        End Using

        If schemaVersion < 2 Then
            Throw New InvalidOperationException("QuestionBank.db schema is too old to upgrade safely.")
        End If

        ' This ALTER runs outside any transaction and before the version-3 early return, so any
        ' file at version 2 or above that lacks the column gets it, including one already at
        ' version 3.
        If Not HasColumn(connection, "QuestionParts", "Part_Choice_Options_JSON") Then
            Using cmd = connection.CreateCommand()
                cmd.CommandText = "ALTER TABLE QuestionParts ADD COLUMN Part_Choice_Options_JSON TEXT;"
                cmd.ExecuteNonQuery()
            End Using
        End If

        Dim hasCorrectAnswerCode = HasColumn(connection, "QuestionParts", "Correct_Answer_Code")
        Dim hasCorrectAnswerText = HasColumn(connection, "QuestionParts", "Correct_Answer_Text")
        ' A version-3 file that is missing either answer column still goes through the full
        ' backfill below.
        If schemaVersion >= 3 AndAlso hasCorrectAnswerCode AndAlso hasCorrectAnswerText Then Return

        Using tx = connection.BeginTransaction()
            Try
                If Not hasCorrectAnswerCode Then
                    ExecuteSchemaCommand(connection, tx, "ALTER TABLE QuestionParts ADD COLUMN Correct_Answer_Code TEXT;")
                End If
                If Not hasCorrectAnswerText Then
                    ExecuteSchemaCommand(connection, tx, "ALTER TABLE QuestionParts ADD COLUMN Correct_Answer_Text TEXT;")
                End If
                ' Backfills only parts where either column is NULL. Correct_Answer_Code becomes
                ' the correct options' codes, joined with commas in option-number order, and a
                ' blank code is replaced by its option number. Correct_Answer_Text becomes their
                ' texts joined with " | ". For example, correct options 1 (code A, text Cairo) and
                ' 3 (blank code, text Giza) give "A,3" and "Cairo | Giza". When a part has no
                ' correct options, GROUP_CONCAT yields NULL and both columns fall back to a
                ' non-empty Correct_Text.
                ExecuteSchemaCommand(connection, tx, "UPDATE QuestionParts AS p SET Correct_Answer_Code = COALESCE((SELECT GROUP_CONCAT(answer_code, ',') FROM (SELECT COALESCE(NULLIF(TRIM(o.Option_Code),''), CAST(o.Option_Number AS TEXT)) AS answer_code FROM QuestionPartCorrectOptions c INNER JOIN QuestionOptions o ON o.Question_Option_ID=c.Question_Option_ID WHERE c.Question_Part_ID=p.Question_Part_ID ORDER BY o.Option_Number)), NULLIF(p.Correct_Text,'')), Correct_Answer_Text = COALESCE((SELECT GROUP_CONCAT(answer_text, ' | ') FROM (SELECT IFNULL(o.Option_Text,'') AS answer_text FROM QuestionPartCorrectOptions c INNER JOIN QuestionOptions o ON o.Question_Option_ID=c.Question_Option_ID WHERE c.Question_Part_ID=p.Question_Part_ID ORDER BY o.Option_Number)), NULLIF(p.Correct_Text,'')) WHERE Correct_Answer_Code IS NULL OR Correct_Answer_Text IS NULL;")
                ' CREATE VIEW fails when the view already exists, so it is dropped first and
                ' recreated with the new answer columns.
                ExecuteSchemaCommand(connection, tx, "DROP VIEW IF EXISTS QuestionAnswerDetailsView;")
                ' The view yields one row per active question, active part and active option of
                ' the same question. The LEFT JOINs keep questions that have no parts or options.
                ' Is_Correct is 1 when a correct-option link pairs that part with that option. The
                ' answer columns fall back from the new columns to Correct_Text and then to an
                ' empty string.
                ExecuteSchemaCommand(connection, tx, "CREATE VIEW QuestionAnswerDetailsView AS SELECT q.Question_ID, q.Question_UID, q.Bank_Question_Number, q.Question_Type_Code, q.Question_Text, p.Question_Part_ID, p.Part_Number, p.Part_Text, o.Question_Option_ID, o.Option_Number, o.Option_Code, o.Option_Text, CASE WHEN c.Question_Option_ID IS NULL THEN 0 ELSE 1 END AS Is_Correct, COALESCE(NULLIF(p.Correct_Answer_Code,''), NULLIF(p.Correct_Text,''), '') AS Correct_Answer_Code, COALESCE(NULLIF(p.Correct_Answer_Text,''), NULLIF(p.Correct_Text,''), '') AS Correct_Answer_Text FROM Questions q LEFT JOIN QuestionParts p ON p.Question_ID=q.Question_ID AND p.Is_Active=1 LEFT JOIN QuestionOptions o ON o.Question_ID=q.Question_ID AND o.Is_Active=1 LEFT JOIN QuestionPartCorrectOptions c ON c.Question_Part_ID=p.Question_Part_ID AND c.Question_Option_ID=o.Question_Option_ID WHERE q.Is_Active=1;")
                Using cmd = connection.CreateCommand()
                    cmd.Transaction = tx
                    cmd.CommandText = "UPDATE DatabaseSchema SET Schema_Version=3, Updated_At=CURRENT_TIMESTAMP WHERE Schema_ID=1;"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "PRAGMA user_version = 3;"
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            Catch
                Try
                    tx.Rollback()
                Catch
                End Try
                Throw
            End Try
        End Using
    End Sub

    Private Shared Function HasColumn(connection As SqliteConnection, tableName As String, columnName As String) As Boolean
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "PRAGMA table_info(" & tableName & ");"
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    If String.Equals(reader.GetString(1), columnName, StringComparison.OrdinalIgnoreCase) Then Return True
                End While
            End Using
        End Using
        Return False
    End Function

    Private Shared Sub ExecuteSchemaCommand(connection As SqliteConnection, transaction As SqliteTransaction, sql As String)
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Rereads the version after any upgrade. It throws when the row is missing or the version is
    ''' below RequiredSchemaVersion, and the message reports both numbers.
    ''' </summary>
    Private Shared Sub ValidateSchema(connection As SqliteConnection)
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Schema_Version FROM DatabaseSchema WHERE Schema_ID = 1 AND Database_Type = 'QuestionBank' LIMIT 1;"
            Dim value = cmd.ExecuteScalar()
            If value Is Nothing OrElse value Is DBNull.Value Then
                Throw New InvalidOperationException("The selected database is not a valid Question Bank database.")
            End If

            Dim schemaVersion = Convert.ToInt32(value, CultureInfo.InvariantCulture)
            If schemaVersion < RequiredSchemaVersion Then
                Throw New InvalidOperationException("QuestionBank.db schema is too old. Required version: " & RequiredSchemaVersion.ToString(CultureInfo.InvariantCulture) & ". Current version: " & schemaVersion.ToString(CultureInfo.InvariantCulture) & ".")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' GetQuestionTypes fills the three Supports properties from the matching columns of
    ''' QuestionTypes. ToString returns Display for list controls.
    ''' </summary>
    Public NotInheritable Class LookupItem
        Public Property Value As String = String.Empty
        Public Property Display As String = String.Empty
        Public Property SupportsOptions As Boolean
        Public Property SupportsMultipleCorrect As Boolean
        Public Property SupportsTextAnswer As Boolean
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    ''' <summary>
    ''' Level holds DifficultyLevels.Difficulty_Level; ValidateQuestionData accepts only 1 to 5 for
    ''' a question. ToString returns Display so list controls show the name.
    ''' </summary>
    Public NotInheritable Class DifficultyItem
        Public Property Level As Integer
        Public Property Display As String = String.Empty
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    ''' <summary>
    ''' Besides mapping QuestionOptions rows, lists of this type are stored as System.Text.Json text
    ''' in Part_Choice_Options_JSON, using the property names as keys. Renaming a property changes
    ''' that stored JSON and stops older rows from deserializing into it.
    ''' </summary>
    Public NotInheritable Class QuestionOptionData
        Public Property OptionNumber As Integer
        Public Property OptionCode As String = String.Empty
        Public Property OptionText As String = String.Empty
    End Class

    ''' <summary>
    ''' CorrectOptionNumbers refer to OptionNumber values in the question's Options list, and
    ''' ValidateQuestionData enforces this. ChoiceOptions is a per-part subset for MultipleChoice,
    ''' saved as JSON. When CorrectAnswerCode is blank, GetStoredCorrectAnswer falls back to
    ''' CorrectText. A ScoreValue of Nothing is stored as NULL.
    ''' </summary>
    Public NotInheritable Class QuestionPartData
        Public Property PartNumber As Integer
        Public Property PartText As String = String.Empty
        Public Property CorrectOptionNumbers As New List(Of Integer)()
        Public Property ChoiceOptions As New List(Of QuestionOptionData)()
        Public Property CorrectAnswerCode As String = String.Empty
        Public Property CorrectAnswerText As String = String.Empty
        Public Property CorrectText As String = String.Empty
        Public Property ScoreValue As Decimal?
    End Class

    Public NotInheritable Class AllowedPeriodData
        Public Property AcademicPeriodId As Integer
        Public Property AcademicYear As String = String.Empty
        Public Property TermName As String = String.Empty
        Public Property PeriodName As String = String.Empty
        Public Property StartsOn As String = String.Empty
        Public Property EndsOn As String = String.Empty
    End Class

    ''' <summary>
    ''' A QuestionId of zero or less makes SaveQuestion insert a new row; anything else updates it.
    ''' The collections start as empty lists, and ValidateQuestionData, ReplaceOptionsAndParts and
    ''' ReplaceAllowedPeriods iterate them without null checks. RevisionNumber is only read back,
    ''' since UpdateQuestion increments the stored value itself.
    ''' </summary>
    Public NotInheritable Class QuestionEditData
        Public Property QuestionId As Integer
        Public Property QuestionUid As String = String.Empty
        Public Property BankQuestionNumber As Integer
        Public Property SubjectUid As String = String.Empty
        Public Property QuestionTypeCode As String = String.Empty
        Public Property QuestionText As String = String.Empty
        Public Property DifficultyLevel As Integer = 3
        Public Property DefaultScore As Decimal = 1
        Public Property QuestionDate As String = String.Empty
        Public Property ValidFrom As String = String.Empty
        Public Property ValidUntil As String = String.Empty
        Public Property UsagePolicy As String = "AlwaysAllowed"
        Public Property QuestionStatus As String = "Ready"
        Public Property RevisionNumber As Integer = 1
        Public Property Notes As String = String.Empty
        Public Property IsActive As Boolean = True
        Public Property Options As New List(Of QuestionOptionData)()
        Public Property Parts As New List(Of QuestionPartData)()
        Public Property AllowedPeriods As New List(Of AllowedPeriodData)()
    End Class

    ''' <summary>
    ''' Holds one flattened SearchQuestions row. OptionSummary, CorrectAnswerSummary and PartCount
    ''' are computed in SQL and are not stored anywhere.
    ''' </summary>
    Public NotInheritable Class QuestionListItem
        Public Property QuestionId As Integer
        Public Property BankQuestionNumber As Integer
        Public Property SubjectUid As String = String.Empty
        Public Property QuestionTypeCode As String = String.Empty
        Public Property QuestionTypeName As String = String.Empty
        Public Property DifficultyLevel As Integer
        Public Property DifficultyName As String = String.Empty
        Public Property QuestionText As String = String.Empty
        Public Property QuestionStatus As String = String.Empty
        Public Property DefaultScore As Decimal
        Public Property QuestionDate As String = String.Empty
        Public Property UsagePolicy As String = String.Empty
        Public Property UsageCount As Integer
        Public Property LastUsedAt As String = String.Empty
        Public Property OptionSummary As String = String.Empty
        Public Property CorrectAnswerSummary As String = String.Empty
        Public Property PartCount As Integer
    End Class

    ''' <summary>
    ''' Duplicates counts both repeats within the batch and questions already stored by an earlier
    ''' import. ImportedQuestions holds the caller's own objects after the import changed their
    ''' number, notes and text.
    ''' </summary>
    Public NotInheritable Class JsonImportBatchResult
        Public Property Added As Integer
        Public Property Duplicates As Integer
        Public Property ImportedQuestions As New List(Of QuestionEditData)()
    End Class

    ''' <summary>
    ''' Returns active types ordered by Sort_Order and then ID. Each Supports flag is True only when
    ''' the column equals 1. Display comes from the Question_Type_Name_Ar column and Value is the
    ''' type code that questions store.
    ''' </summary>
    Public Shared Function GetQuestionTypes() As List(Of LookupItem)
        Dim list As New List(Of LookupItem)()
        Using connection = OpenConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Question_Type_Code, Question_Type_Name_Ar, Supports_Options, Supports_Multiple_Correct, Supports_Text_Answer FROM QuestionTypes WHERE Is_Active = 1 ORDER BY Sort_Order, Question_Type_ID;"
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    list.Add(New LookupItem With {
                        .Value = reader.GetString(0),
                        .Display = reader.GetString(1),
                        .SupportsOptions = reader.GetInt32(2) = 1,
                        .SupportsMultipleCorrect = reader.GetInt32(3) = 1,
                        .SupportsTextAnswer = reader.GetInt32(4) = 1
                    })
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns active difficulty levels ordered by Sort_Order and then level, with the display name
    ''' taken from the Difficulty_Name_Ar column.
    ''' </summary>
    Public Shared Function GetDifficultyLevels() As List(Of DifficultyItem)
        Dim list As New List(Of DifficultyItem)()
        Using connection = OpenConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Difficulty_Level, Difficulty_Name_Ar FROM DifficultyLevels WHERE Is_Active = 1 ORDER BY Sort_Order, Difficulty_Level;"
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    list.Add(New DifficultyItem With {
                        .Level = reader.GetInt32(0),
                        .Display = reader.GetString(1)
                    })
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns the highest stored number plus one, or 1 for an empty table. Archived and inactive
    ''' questions count too, because no Is_Active filter is applied.
    ''' </summary>
    Public Shared Function GetNextBankQuestionNumber() As Integer
        Using connection = OpenConnection(), cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT IFNULL(MAX(Bank_Question_Number), 0) + 1 FROM Questions;"
            Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Builds the WHERE clause from an always-present active filter plus one clause for each
    ''' non-blank filter, and each value is bound as a parameter. Filters that are blank or have no
    ''' value are ignored entirely. Search text is trimmed and wrapped in %, so it matches as a
    ''' substring: " 12 " becomes "%12%", which matches bank numbers 12, 120 and 312. SQLite LIKE
    ''' ignores case only for ASCII letters.
    ''' </summary>
    Public Shared Function SearchQuestions(searchText As String, subjectUid As String, questionTypeCode As String, difficultyLevel As Integer?) As List(Of QuestionListItem)
        Dim items As New List(Of QuestionListItem)()
        Using connection = OpenConnection(), cmd = connection.CreateCommand()
            Dim conditions As New List(Of String) From {"q.Is_Active = 1"}
            If Not String.IsNullOrWhiteSpace(searchText) Then
                ' The single $search parameter serves every LIKE here. It covers question text,
                ' bank number as text, notes, active options' code and text, and active parts'
                ' text and all three answer columns.
                conditions.Add("(q.Question_Text LIKE $search OR CAST(q.Bank_Question_Number AS TEXT) LIKE $search OR IFNULL(q.Notes,'') LIKE $search OR EXISTS (SELECT 1 FROM QuestionOptions so WHERE so.Question_ID=q.Question_ID AND so.Is_Active=1 AND (IFNULL(so.Option_Code,'') LIKE $search OR IFNULL(so.Option_Text,'') LIKE $search)) OR EXISTS (SELECT 1 FROM QuestionParts sp WHERE sp.Question_ID=q.Question_ID AND sp.Is_Active=1 AND (IFNULL(sp.Part_Text,'') LIKE $search OR IFNULL(sp.Correct_Text,'') LIKE $search OR IFNULL(sp.Correct_Answer_Code,'') LIKE $search OR IFNULL(sp.Correct_Answer_Text,'') LIKE $search)))")
                cmd.Parameters.AddWithValue("$search", "%" & searchText.Trim() & "%")
            End If
            If Not String.IsNullOrWhiteSpace(subjectUid) Then
                conditions.Add("q.Subject_UID = $subjectUid")
                cmd.Parameters.AddWithValue("$subjectUid", subjectUid.Trim())
            End If
            If Not String.IsNullOrWhiteSpace(questionTypeCode) Then
                conditions.Add("q.Question_Type_Code = $type")
                cmd.Parameters.AddWithValue("$type", questionTypeCode.Trim())
            End If
            If difficultyLevel.HasValue Then
                conditions.Add("q.Difficulty_Level = $difficulty")
                cmd.Parameters.AddWithValue("$difficulty", difficultyLevel.Value)
            End If

            ' The display text falls back to the first active part's text when the question text
            ' is blank, which JSON-imported questions store. The options summary joins "code:
            ' text" items with " / ". The answer summary gives one "P01:…" entry per part, using
            ' code plus text, then text alone, then Correct_Text, then a dash: code A with text
            ' Cairo gives "P01:A: Cairo". The INNER JOINs drop questions whose type or difficulty
            ' has no lookup row.
            cmd.CommandText = "SELECT q.Question_ID, q.Bank_Question_Number, q.Subject_UID, q.Question_Type_Code, qt.Question_Type_Name_Ar, q.Difficulty_Level, dl.Difficulty_Name_Ar, COALESCE(NULLIF(TRIM(q.Question_Text),''), (SELECT sp.Part_Text FROM QuestionParts sp WHERE sp.Question_ID=q.Question_ID AND sp.Is_Active=1 ORDER BY sp.Part_Number LIMIT 1), '') AS Display_Question_Text, q.Question_Status, q.Default_Score, IFNULL(q.Question_Date,''), IFNULL(q.Usage_Policy,''), IFNULL(us.Usage_Count,0), IFNULL(us.Last_Used_At,''), IFNULL((SELECT GROUP_CONCAT(option_value, ' / ') FROM (SELECT CASE WHEN TRIM(IFNULL(so.Option_Code,'')) <> '' THEN so.Option_Code || ': ' || IFNULL(so.Option_Text,'') ELSE IFNULL(so.Option_Text, CAST(so.Option_Number AS TEXT)) END AS option_value FROM QuestionOptions so WHERE so.Question_ID=q.Question_ID AND so.Is_Active=1 ORDER BY so.Option_Number)),''), IFNULL((SELECT GROUP_CONCAT(answer_value, ' | ') FROM (SELECT 'P' || printf('%02d', sp.Part_Number) || ':' || COALESCE(NULLIF(sp.Correct_Answer_Code,'') || CASE WHEN NULLIF(sp.Correct_Answer_Text,'') IS NOT NULL THEN ': ' || sp.Correct_Answer_Text ELSE '' END, NULLIF(sp.Correct_Answer_Text,''), NULLIF(sp.Correct_Text,''), '—') AS answer_value FROM QuestionParts sp WHERE sp.Question_ID=q.Question_ID AND sp.Is_Active=1 ORDER BY sp.Part_Number)),''), IFNULL((SELECT COUNT(*) FROM QuestionParts cp WHERE cp.Question_ID=q.Question_ID AND cp.Is_Active=1),0) FROM Questions q INNER JOIN QuestionTypes qt ON qt.Question_Type_Code=q.Question_Type_Code INNER JOIN DifficultyLevels dl ON dl.Difficulty_Level=q.Difficulty_Level LEFT JOIN QuestionUsageSummary us ON us.Question_ID=q.Question_ID WHERE " & String.Join(" AND ", conditions) & " ORDER BY q.Bank_Question_Number DESC, q.Question_ID DESC;"
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    items.Add(New QuestionListItem With {
                        .QuestionId = reader.GetInt32(0),
                        .BankQuestionNumber = reader.GetInt32(1),
                        .SubjectUid = reader.GetString(2),
                        .QuestionTypeCode = reader.GetString(3),
                        .QuestionTypeName = reader.GetString(4),
                        .DifficultyLevel = reader.GetInt32(5),
                        .DifficultyName = reader.GetString(6),
                        .QuestionText = reader.GetString(7),
                        .QuestionStatus = reader.GetString(8),
                        .DefaultScore = Convert.ToDecimal(reader.GetDouble(9), CultureInfo.InvariantCulture),
                        .QuestionDate = reader.GetString(10),
                        .UsagePolicy = reader.GetString(11),
                        .UsageCount = reader.GetInt32(12),
                        .LastUsedAt = reader.GetString(13),
                        .OptionSummary = reader.GetString(14),
                        .CorrectAnswerSummary = reader.GetString(15),
                        .PartCount = reader.GetInt32(16)
                    })
                End While
            End Using
        End Using
        Return items
    End Function

    ''' <summary>
    ''' Returns Nothing for an ID of zero or less without touching the database. Otherwise it
    ''' searches by ID alone, across every candidate path.
    ''' </summary>
    Public Shared Function LoadQuestion(questionId As Integer) As QuestionEditData
        If questionId <= 0 Then Return Nothing
        Return LoadQuestionForDocument(questionId, String.Empty, 0, String.Empty)
    End Function

    ''' <summary>
    ''' Any one identifier is enough; when all four are empty, the method returns Nothing. Each
    ''' existing candidate file is opened and searched in turn, and the first question that
    ''' HasUsableQuestionData accepts is returned. Errors from a path are remembered and the search
    ''' moves on. If no path produced usable data, the last error is rethrown; if none failed, the
    ''' result is Nothing.
    ''' </summary>
    Public Shared Function LoadQuestionForDocument(questionId As Integer,
                                                   questionUid As String,
                                                   bankQuestionNumber As Integer,
                                                   questionText As String) As QuestionEditData
        If questionId <= 0 AndAlso String.IsNullOrWhiteSpace(questionUid) AndAlso bankQuestionNumber <= 0 AndAlso String.IsNullOrWhiteSpace(questionText) Then Return Nothing

        OMRUserStorage.EnsureDatabase("QuestionBank.db", Nothing)

        Dim lastError As Exception = Nothing
        For Each candidatePath In GetDatabasePathCandidates()
            If Not IO.File.Exists(candidatePath) Then Continue For
            Try
                Using connection = OpenConnectionAtPath(candidatePath)
                    Dim loaded = LoadQuestionFromConnection(connection, questionId, questionUid, bankQuestionNumber, questionText)
                    ' A Matching question found without usable options or parts is not returned.
                    ' The loop goes on to the next candidate instead.
                    If HasUsableQuestionData(loaded) Then
                        Return loaded
                    End If
                End Using
            Catch ex As Exception
                lastError = ex
            End Try
        Next

        If lastError IsNot Nothing Then
            ' ExecuteServices.Capture.Throw rethrows the stored exception with its original stack
            ' trace rather than one starting here.
            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(lastError).Throw()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Each identifier becomes its own condition with a parameter at the same index. The conditions
    ''' are tried one at a time in this order, not combined with AND, and the first matching row
    ''' wins. For example, when the UID matches nothing but bank number 42 exists, the question
    ''' numbered 42 is returned even if its ID differs from questionId. Active and archived
    ''' questions are both loadable.
    ''' </summary>
    Private Shared Function LoadQuestionFromConnection(connection As SqliteConnection,
                                                       questionId As Integer,
                                                       questionUid As String,
                                                       bankQuestionNumber As Integer,
                                                       questionText As String) As QuestionEditData
        Dim lookupConditions As New List(Of String)()
        Dim lookupParameters As New List(Of KeyValuePair(Of String, Object))()

        If Not String.IsNullOrWhiteSpace(questionUid) Then
            lookupConditions.Add("Question_UID=$uid")
            lookupParameters.Add(New KeyValuePair(Of String, Object)("$uid", questionUid.Trim()))
        End If

        If bankQuestionNumber > 0 Then
            lookupConditions.Add("Bank_Question_Number=$bankNumber")
            lookupParameters.Add(New KeyValuePair(Of String, Object)("$bankNumber", bankQuestionNumber))
        End If

        If questionId > 0 Then
            lookupConditions.Add("Question_ID=$id")
            lookupParameters.Add(New KeyValuePair(Of String, Object)("$id", questionId))
        End If

        If Not String.IsNullOrWhiteSpace(questionText) Then
            ' Both sides are trimmed in SQL, and the = comparison is case-sensitive under SQLite's
            ' default BINARY collation, unless the column declares another collation.
            lookupConditions.Add("TRIM(Question_Text)=TRIM($questionText)")
            lookupParameters.Add(New KeyValuePair(Of String, Object)("$questionText", questionText.Trim()))
        End If

        For conditionIndex = 0 To lookupConditions.Count - 1
            Dim item As QuestionEditData = Nothing
            Using cmd = connection.CreateCommand()
                ' LIMIT 1 has no ORDER BY, so when several rows match, SQLite decides which one is
                ' returned.
                cmd.CommandText = "SELECT Question_ID, Question_UID, Bank_Question_Number, Subject_UID, Question_Type_Code, Question_Text, Difficulty_Level, Default_Score, IFNULL(Question_Date,''), IFNULL(Valid_From,''), IFNULL(Valid_Until,''), Usage_Policy, Question_Status, Revision_Number, IFNULL(Notes,''), Is_Active FROM Questions WHERE " & lookupConditions(conditionIndex) & " LIMIT 1;"
                cmd.Parameters.AddWithValue(lookupParameters(conditionIndex).Key, lookupParameters(conditionIndex).Value)
                Using reader = cmd.ExecuteReader()
                    If reader.Read() Then
                        item = New QuestionEditData With {
                            .QuestionId = reader.GetInt32(0),
                            .QuestionUid = reader.GetString(1),
                            .BankQuestionNumber = reader.GetInt32(2),
                            .SubjectUid = reader.GetString(3),
                            .QuestionTypeCode = reader.GetString(4),
                            .QuestionText = reader.GetString(5),
                            .DifficultyLevel = reader.GetInt32(6),
                            .DefaultScore = Convert.ToDecimal(reader.GetDouble(7)),
                            .QuestionDate = reader.GetString(8),
                            .ValidFrom = reader.GetString(9),
                            .ValidUntil = reader.GetString(10),
                            .UsagePolicy = reader.GetString(11),
                            .QuestionStatus = reader.GetString(12),
                            .RevisionNumber = reader.GetInt32(13),
                            .Notes = reader.GetString(14),
                            .IsActive = reader.GetInt32(15) = 1
                        }
                    End If
                End Using
            End Using

            If item IsNot Nothing Then
                item.Options = LoadOptions(connection, item.QuestionId)
                ' The type code is compared trimmed and without regard to case. Matching questions
                ' read correct options with separate per-part queries and do not read part choice
                ' JSON.
                If String.Equals(If(item.QuestionTypeCode, String.Empty).Trim(), "Matching", StringComparison.OrdinalIgnoreCase) Then
                    item.Parts = LoadMatchingParts(connection, item.QuestionId)
                Else
                    item.Parts = LoadParts(connection, item.QuestionId)
                End If
                item.AllowedPeriods = LoadAllowedPeriods(connection, item.QuestionId)
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False for Nothing and True for any question whose type is not Matching. A Matching
    ''' question needs at least one option with text or code and at least one part with text.
    ''' </summary>
    Private Shared Function HasUsableQuestionData(data As QuestionEditData) As Boolean
        If data Is Nothing Then Return False
        If Not String.Equals(If(data.QuestionTypeCode, String.Empty).Trim(), "Matching", StringComparison.OrdinalIgnoreCase) Then Return True

        Dim hasOptions = data.Options IsNot Nothing AndAlso data.Options.Any(
            Function(item) item IsNot Nothing AndAlso (Not String.IsNullOrWhiteSpace(item.OptionText) OrElse Not String.IsNullOrWhiteSpace(item.OptionCode)))

        Dim hasParts = data.Parts IsNot Nothing AndAlso data.Parts.Any(
            Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.PartText))

        Return hasOptions AndAlso hasParts
    End Function

    ''' <summary>
    ''' Returns active options in option-number order, with NULL codes and texts turned into empty
    ''' strings.
    ''' </summary>
    Private Shared Function LoadOptions(connection As SqliteConnection, questionId As Integer) As List(Of QuestionOptionData)
        Dim list As New List(Of QuestionOptionData)()
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Option_Number, IFNULL(Option_Code,''), IFNULL(Option_Text,'') FROM QuestionOptions WHERE Question_ID=$id AND Is_Active=1 ORDER BY Option_Number;"
            cmd.Parameters.AddWithValue("$id", questionId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    list.Add(New QuestionOptionData With {
                        .OptionNumber = reader.GetInt32(0),
                        .OptionCode = reader.GetString(1),
                        .OptionText = reader.GetString(2)
                    })
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns one row per active part. The LEFT JOINs keep parts that have no correct options;
    ''' their CSV is empty. Column 4 is the answer code with Correct_Text as fallback. Column 5 is
    ''' the stored answer text, or else the correct options' texts joined with " | ", or else
    ''' Correct_Text. Column 7 joins correct option numbers, for example "2,4".
    ''' </summary>
    Private Shared Function LoadParts(connection As SqliteConnection, questionId As Integer) As List(Of QuestionPartData)
        Dim list As New List(Of QuestionPartData)()
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT p.Question_Part_ID, p.Part_Number, IFNULL(p.Part_Text,''), IFNULL(p.Correct_Text,''), IFNULL(p.Correct_Answer_Code,IFNULL(p.Correct_Text,'')), IFNULL(NULLIF(p.Correct_Answer_Text,''),IFNULL((SELECT GROUP_CONCAT(answer_text, ' | ') FROM (SELECT IFNULL(co2.Option_Text,'') AS answer_text FROM QuestionPartCorrectOptions c2 INNER JOIN QuestionOptions co2 ON co2.Question_Option_ID=c2.Question_Option_ID WHERE c2.Question_Part_ID=p.Question_Part_ID ORDER BY co2.Option_Number)),IFNULL(p.Correct_Text,''))), p.Score_Value, IFNULL(GROUP_CONCAT(o.Option_Number, ','),'') AS CorrectOptions, IFNULL(p.Part_Choice_Options_JSON,'') AS PartChoiceOptionsJson FROM QuestionParts p LEFT JOIN QuestionPartCorrectOptions c ON c.Question_Part_ID=p.Question_Part_ID LEFT JOIN QuestionOptions o ON o.Question_Option_ID=c.Question_Option_ID WHERE p.Question_ID=$id AND p.Is_Active=1 GROUP BY p.Question_Part_ID, p.Part_Number, p.Part_Text, p.Correct_Text, p.Correct_Answer_Code, p.Correct_Answer_Text, p.Score_Value ORDER BY p.Part_Number;"
            cmd.Parameters.AddWithValue("$id", questionId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim part As New QuestionPartData With {
                        .PartNumber = reader.GetInt32(1),
                        .PartText = reader.GetString(2),
                        .CorrectAnswerCode = reader.GetString(3),
                        .CorrectAnswerText = reader.GetString(5),
                        .CorrectText = reader.GetString(3),
                        .ScoreValue = If(reader.IsDBNull(6), CType(Nothing, Decimal?), Convert.ToDecimal(reader.GetDouble(6)))
                    }
                    If Not String.IsNullOrWhiteSpace(reader.GetString(4)) Then
                        part.CorrectAnswerCode = reader.GetString(4)
                    End If
                    ' Tokens that are not integers are skipped. The list is then sorted, so "4,2"
                    ' yields [2, 4] whatever order the concatenation produced.
                    Dim csv = reader.GetString(7)
                    If Not String.IsNullOrWhiteSpace(csv) Then
                        For Each numberText In csv.Split(","c)
                            Dim value As Integer
                            If Integer.TryParse(numberText.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                                part.CorrectOptionNumbers.Add(value)
                            End If
                        Next
                    End If
                    part.CorrectOptionNumbers.Sort()
                    Dim partChoiceJson = reader.GetString(8)
                    If Not String.IsNullOrWhiteSpace(partChoiceJson) Then
                        ' JSON null deserializes to Nothing and is replaced by an empty list.
                        ' Malformed JSON throws, which LoadQuestionForDocument catches for that
                        ' candidate path.
                        part.ChoiceOptions = System.Text.Json.JsonSerializer.Deserialize(Of List(Of QuestionOptionData))(partChoiceJson)
                        If part.ChoiceOptions Is Nothing Then part.ChoiceOptions = New List(Of QuestionOptionData)()
                    End If
                    list.Add(part)
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Works in two passes. It reads every part and records its row ID in a parallel list, then
    ''' queries correct options per part once the first reader is closed. Unlike LoadParts,
    ''' CorrectAnswerText here is the raw column with no option-text fallback, and ChoiceOptions
    ''' stays empty.
    ''' </summary>
    Private Shared Function LoadMatchingParts(connection As SqliteConnection, questionId As Integer) As List(Of QuestionPartData)
        Dim list As New List(Of QuestionPartData)()
        Dim partIds As New List(Of Integer)()

        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT Question_Part_ID, Part_Number, IFNULL(Part_Text,''), IFNULL(Correct_Text,''), IFNULL(Correct_Answer_Code,IFNULL(Correct_Text,'')), IFNULL(Correct_Answer_Text,''), Score_Value FROM QuestionParts WHERE Question_ID=$id AND Is_Active=1 ORDER BY Part_Number;"
            cmd.Parameters.AddWithValue("$id", questionId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim part As New QuestionPartData With {
                        .PartNumber = reader.GetInt32(1),
                        .PartText = reader.GetString(2),
                        .CorrectAnswerCode = reader.GetString(4),
                        .CorrectAnswerText = reader.GetString(5),
                        .CorrectText = reader.GetString(3),
                        .ScoreValue = If(reader.IsDBNull(6), CType(Nothing, Decimal?), Convert.ToDecimal(reader.GetDouble(6)))
                    }
                    partIds.Add(reader.GetInt32(0))
                    list.Add(part)
                End While
            End Using
        End Using

        ' Both lists grow together, so Math.Min only guards the index. A failure for one part is
        ' swallowed, leaving that part with no correct option numbers.
        For index = 0 To Math.Min(partIds.Count, list.Count) - 1
            Try
                LoadMatchingCorrectOptionNumbers(connection, partIds(index), list(index))
            Catch
            End Try
        Next

        Return list
    End Function

    ''' <summary>
    ''' Appends the part's correct option numbers from the link table and sorts them. It returns
    ''' without a query for a missing part or an ID of zero or less.
    ''' </summary>
    Private Shared Sub LoadMatchingCorrectOptionNumbers(connection As SqliteConnection, partId As Integer, part As QuestionPartData)
        If part Is Nothing OrElse partId <= 0 Then Return
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT o.Option_Number FROM QuestionPartCorrectOptions c INNER JOIN QuestionOptions o ON o.Question_Option_ID=c.Question_Option_ID WHERE c.Question_Part_ID=$partId ORDER BY o.Option_Number;"
            cmd.Parameters.AddWithValue("$partId", partId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    part.CorrectOptionNumbers.Add(reader.GetInt32(0))
                End While
            End Using
        End Using
        part.CorrectOptionNumbers.Sort()
    End Sub

    ''' <summary>
    ''' The INNER JOIN drops links to periods that no longer exist. Results are ordered by year,
    ''' term and period name, and NULL text becomes empty.
    ''' </summary>
    Private Shared Function LoadAllowedPeriods(connection As SqliteConnection, questionId As Integer) As List(Of AllowedPeriodData)
        Dim list As New List(Of AllowedPeriodData)()
        Using cmd = connection.CreateCommand()
            cmd.CommandText = "SELECT ap.Academic_Period_ID, ap.Academic_Year, IFNULL(ap.Term_Name,''), IFNULL(ap.Period_Name,''), IFNULL(ap.Starts_On,''), IFNULL(ap.Ends_On,'') FROM QuestionAllowedPeriods qap INNER JOIN AcademicPeriods ap ON ap.Academic_Period_ID=qap.Academic_Period_ID WHERE qap.Question_ID=$id ORDER BY ap.Academic_Year, ap.Term_Name, ap.Period_Name;"
            cmd.Parameters.AddWithValue("$id", questionId)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    list.Add(New AllowedPeriodData With {
                        .AcademicPeriodId = reader.GetInt32(0),
                        .AcademicYear = reader.GetString(1),
                        .TermName = reader.GetString(2),
                        .PeriodName = reader.GetString(3),
                        .StartsOn = reader.GetString(4),
                        .EndsOn = reader.GetString(5)
                    })
                End While
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Validation runs before the license check and before any connection is opened. The operation
    ''' kind is CreateNew for an ID of zero or less and ModifyExisting otherwise, and a blocked
    ''' operation throws with BlockExplanation. Insert or update, children and periods then run in
    ''' one transaction. The new ID is returned but is not written back into data.QuestionId.
    ''' </summary>
    Public Shared Function SaveQuestion(data As QuestionEditData) As Integer
        ValidateQuestionData(data)
        OMRLicenseOperationMonitor.Observe(If(data.QuestionId <= 0, OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting), "QuestionBank.SaveQuestion")
        If OMRLicenseOperationMonitor.TryBlockOperation(If(data.QuestionId <= 0, OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting), "QuestionBank.SaveQuestion") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Using connection = OpenConnection()
            Using tx = connection.BeginTransaction()
                Try
                    Dim questionId As Integer
                    If data.QuestionId <= 0 Then
                        questionId = InsertQuestion(connection, tx, data)
                    Else
                        UpdateQuestion(connection, tx, data)
                        questionId = data.QuestionId
                    End If

                    ' Children are replaced after the question row exists because they need its
                    ' ID. Every save deletes and reinserts all options and parts, so their UIDs
                    ' and row IDs change on each save.
                    ReplaceOptionsAndParts(connection, tx, questionId, data)
                    ReplaceAllowedPeriods(connection, tx, questionId, data.AllowedPeriods)
                    tx.Commit()
                    Return questionId
                Catch
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rejects a null or empty list, then checks the license once as CreateNew under the same
    ''' operation name SaveQuestion uses. The whole batch shares one transaction, so one invalid
    ''' question rolls back every insert. Objects mutated before the failure stay mutated. Bank
    ''' numbers continue from the highest stored number plus one, read inside the transaction.
    ''' </summary>
    Public Shared Function ImportNewJsonQuestions(questions As List(Of QuestionEditData)) As JsonImportBatchResult
        If questions Is Nothing OrElse questions.Count = 0 Then
            Throw New InvalidOperationException("No JSON questions were selected.")
        End If

        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveQuestion")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveQuestion") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Dim result As New JsonImportBatchResult()
        Using connection = OpenConnection()
            Using tx = connection.BeginTransaction()
                Try
                    Dim nextNumber As Integer
                    Using cmd = connection.CreateCommand()
                        cmd.Transaction = tx
                        cmd.CommandText = "SELECT COALESCE(MAX(Bank_Question_Number), 0) + 1 FROM Questions;"
                        nextNumber = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                    End Using

                    ' An ordinal set of signatures: the first occurrence of a question in the
                    ' batch is imported and later identical ones only count as duplicates.
                    Dim signatures As New HashSet(Of String)(StringComparer.Ordinal)
                    For Each data As QuestionEditData In questions
                        If data Is Nothing Then Throw New InvalidOperationException("Empty question in batch.")
                        ' Any non-zero ID, negative ones included, aborts the entire batch rather
                        ' than being skipped.
                        If data.QuestionId <> 0 Then Throw New InvalidOperationException("JSON import cannot update existing questions.")

                        Dim signature = ComputeJsonQuestionSignature(data)
                        If Not signatures.Add(signature) Then
                            result.Duplicates += 1
                            Continue For
                        End If

                        ' The marker stored in Notes is what later imports match against. It must
                        ' match exactly, with the same subject and type, on an active row. An
                        ' archived import, or one whose Notes were edited, no longer blocks a
                        ' re-import.
                        Dim marker = "OMR_JSON_IMPORT:" & signature
                        Dim exists As Boolean
                        Using cmd = connection.CreateCommand()
                            cmd.Transaction = tx
                            cmd.CommandText = "SELECT 1 FROM Questions WHERE Subject_UID=$subject AND Question_Type_Code=$type AND Notes=$notes AND Is_Active=1 LIMIT 1;"
                            cmd.Parameters.AddWithValue("$subject", data.SubjectUid.Trim())
                            cmd.Parameters.AddWithValue("$type", data.QuestionTypeCode.Trim())
                            cmd.Parameters.AddWithValue("$notes", marker)
                            exists = cmd.ExecuteScalar() IsNot Nothing
                        End Using
                        If exists Then
                            result.Duplicates += 1
                            Continue For
                        End If

                        ' The check runs before the number is assigned, so 999999 is the last
                        ' number an import can use.
                        If nextNumber > 999999 Then
                            Throw New InvalidOperationException("Question Bank number limit (999999) reached.")
                        End If

                        ' The assigned number and the marker overwrite any incoming values, and
                        ' the question text is cleared. ValidateQuestionData accepts the blank
                        ' text only because Notes now starts with the import marker and at least
                        ' one part has text. The signature was computed earlier and so still
                        ' reflects the original text.
                        data.BankQuestionNumber = nextNumber
                        data.Notes = marker
                        data.QuestionText = String.Empty
                        ValidateQuestionData(data)
                        Dim questionId = InsertQuestion(connection, tx, data)
                        ReplaceOptionsAndParts(connection, tx, questionId, data)
                        ReplaceAllowedPeriods(connection, tx, questionId, data.AllowedPeriods)
                        result.ImportedQuestions.Add(data)
                        result.Added += 1
                        ' The counter advances only after an insert, so skipped duplicates consume
                        ' no bank number.
                        nextNumber += 1
                    Next

                    tx.Commit()
                Catch
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Every field is written as its length, a colon and the value, so field boundaries cannot
    ''' blur: "ab","c" gives "2:ab1:c" while "a","bc" gives "1:a2:bc". Options, parts and correct
    ''' numbers are sorted first, so input order does not change the hash. The hash is the
    ''' 64-character uppercase hexadecimal form of SHA-256 over the UTF-8 text.
    ''' </summary>
    Private Shared Function ComputeJsonQuestionSignature(data As QuestionEditData) As String
        Dim parts As New List(Of String) From {
            data.SubjectUid.Trim(),
            data.QuestionTypeCode.Trim(),
            data.QuestionText.Trim(),
            data.DefaultScore.ToString(CultureInfo.InvariantCulture)
        }

        For Each optionItem In data.Options.OrderBy(Function(o) o.OptionNumber)
            parts.Add(optionItem.OptionNumber.ToString(CultureInfo.InvariantCulture))
            parts.Add(If(optionItem.OptionCode, String.Empty).Trim())
            parts.Add(If(optionItem.OptionText, String.Empty).Trim())
        Next

        For Each item In data.Parts.OrderBy(Function(p) p.PartNumber)
            parts.Add(item.PartNumber.ToString(CultureInfo.InvariantCulture))
            parts.Add(If(item.PartText, String.Empty).Trim())
            parts.Add(If(item.CorrectAnswerCode, String.Empty).Trim())
            parts.Add(If(item.CorrectAnswerText, String.Empty).Trim())
            For Each c In item.CorrectOptionNumbers.OrderBy(Function(number) number)
                parts.Add(c.ToString(CultureInfo.InvariantCulture))
            Next
        Next

        Dim builder As New System.Text.StringBuilder()
        For Each item In parts
            builder.Append(item.Length.ToString(CultureInfo.InvariantCulture)).Append(":"c).Append(item)
        Next

        Dim hash = System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(builder.ToString()))
        Return BitConverter.ToString(hash).Replace("-", "")
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException for the first rule that fails, or ArgumentNullException for
    ''' Nothing. Essay and MultipleChoice are compared with exact case and no trimming.
    ''' IsOptionBasedQuestionType trims the code first, so " Essay" is not treated as an essay.
    ''' </summary>
    Private Shared Sub ValidateQuestionData(data As QuestionEditData)
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If data.BankQuestionNumber <= 0 Then Throw New InvalidOperationException("Question number is required.")
        If String.IsNullOrWhiteSpace(data.SubjectUid) Then Throw New InvalidOperationException("Subject is required.")
        If String.IsNullOrWhiteSpace(data.QuestionTypeCode) Then Throw New InvalidOperationException("Question type is required.")
        ' Blank question text is allowed only for JSON imports: Notes must start with the import
        ' marker and at least one part must have text.
        If String.IsNullOrWhiteSpace(data.QuestionText) AndAlso Not (If(data.Notes, String.Empty).StartsWith("OMR_JSON_IMPORT:", StringComparison.Ordinal) AndAlso data.Parts IsNot Nothing AndAlso data.Parts.Any(Function(part) part IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(part.PartText))) Then Throw New InvalidOperationException("Question text is required.")
        If data.DifficultyLevel < 1 OrElse data.DifficultyLevel > 5 Then Throw New InvalidOperationException("Difficulty level is invalid.")
        If data.DefaultScore <= 0D Then Throw New InvalidOperationException("Score must be greater than zero.")

        Dim isEssayQuestion = String.Equals(data.QuestionTypeCode, "Essay", StringComparison.Ordinal)
        If isEssayQuestion Then
            ' Together with the positive-score check above, an essay score must be a whole number
            ' from 1 to 1000: 10 passes, 2.5 and 1001 fail.
            If data.DefaultScore <> Decimal.Truncate(data.DefaultScore) OrElse data.DefaultScore > 1000D Then
                Throw New InvalidOperationException("Essay default score must be a whole number from 1 to 1000.")
            End If
        End If

        Dim isOptionBasedQuestion = IsOptionBasedQuestionType(data.QuestionTypeCode)
        If isOptionBasedQuestion Then
            If data.Options.Count < 2 OrElse data.Options.Count > 20 Then
                Throw New InvalidOperationException("This question type requires between 2 and 20 options.")
            End If
        End If
        ' Option numbers must be positive and unique for every type. Option text is required only
        ' for option-based types.
        Dim optionNumbers As New HashSet(Of Integer)()
        For Each item In data.Options
            If item.OptionNumber <= 0 Then Throw New InvalidOperationException("Option numbers must be greater than zero.")
            If Not optionNumbers.Add(item.OptionNumber) Then Throw New InvalidOperationException("Option numbers must be unique.")
            If isOptionBasedQuestion AndAlso String.IsNullOrWhiteSpace(item.OptionText) Then
                Throw New InvalidOperationException("Enter the text of each answer before saving the question.")
            End If
        Next

        Dim partNumbers As New HashSet(Of Integer)()
        For Each part In data.Parts
            If part.PartNumber <= 0 Then Throw New InvalidOperationException("Part numbers must be greater than zero.")
            If Not partNumbers.Add(part.PartNumber) Then Throw New InvalidOperationException("Part numbers must be unique.")
            For Each correctNumber In part.CorrectOptionNumbers
                If Not optionNumbers.Contains(correctNumber) Then
                    Throw New InvalidOperationException("Part " & part.PartNumber.ToString(CultureInfo.InvariantCulture) & " refers to option " & correctNumber.ToString(CultureInfo.InvariantCulture) & ", but that option does not exist.")
                End If
            Next
            ' For MultipleChoice, a part's own choices must be non-null, unique by number, present
            ' among the question's options and carry text. Its correct numbers must also be among
            ' those choices. With options 1 to 4, part choices {1,2,3} and correct option 4,
            ' validation fails.
            If String.Equals(data.QuestionTypeCode, "MultipleChoice", StringComparison.Ordinal) AndAlso part.ChoiceOptions IsNot Nothing AndAlso part.ChoiceOptions.Count > 0 Then
                Dim partOptionNumbers As New HashSet(Of Integer)()
                For Each choice In part.ChoiceOptions
                    If choice Is Nothing OrElse Not partOptionNumbers.Add(choice.OptionNumber) OrElse Not optionNumbers.Contains(choice.OptionNumber) OrElse String.IsNullOrWhiteSpace(choice.OptionText) Then
                        Throw New InvalidOperationException("Options for item " & part.PartNumber.ToString(CultureInfo.InvariantCulture) & " are invalid.")
                    End If
                Next
                If part.CorrectOptionNumbers.Any(Function(n) Not partOptionNumbers.Contains(n)) Then
                    Throw New InvalidOperationException("The correct answer is not among the item options.")
                End If
            End If
            If isOptionBasedQuestion AndAlso part.CorrectOptionNumbers.Count = 0 Then
                Throw New InvalidOperationException("Select the correct answer for item " & part.PartNumber.ToString(CultureInfo.InvariantCulture) & ".")
            End If
            If isEssayQuestion Then
                If String.IsNullOrWhiteSpace(part.PartText) Then
                    Throw New InvalidOperationException("Each essay item must have question text.")
                End If
                If Not part.ScoreValue.HasValue OrElse part.ScoreValue.Value <= 0D OrElse part.ScoreValue.Value > 1000D OrElse part.ScoreValue.Value <> Decimal.Truncate(part.ScoreValue.Value) Then
                    Throw New InvalidOperationException("Each essay item needs a whole-number maximum score (1-1000).")
                End If
            End If
            ' Types that are neither option-based nor essay need a correct answer code or text on
            ' every part.
            If Not isOptionBasedQuestion AndAlso Not isEssayQuestion AndAlso String.IsNullOrWhiteSpace(part.CorrectAnswerText) AndAlso String.IsNullOrWhiteSpace(part.CorrectAnswerCode) Then
                Throw New InvalidOperationException("Enter the correct answer text for item " & part.PartNumber.ToString(CultureInfo.InvariantCulture) & ".")
            End If
        Next
        ' The part loop accepts an empty list, so this check after it is what requires at least
        ' one part.
        If data.Parts.Count = 0 Then Throw New InvalidOperationException("At least one part/paragraph is required.")

        Dim validFrom As DateTime
        Dim validUntil As DateTime
        ' The dates are compared only when both are present and both parse with the invariant
        ' culture; an unparseable date never fails validation.
        If Not String.IsNullOrWhiteSpace(data.ValidFrom) AndAlso
           Not String.IsNullOrWhiteSpace(data.ValidUntil) AndAlso
           DateTime.TryParse(data.ValidFrom, CultureInfo.InvariantCulture, DateTimeStyles.None, validFrom) AndAlso
           DateTime.TryParse(data.ValidUntil, CultureInfo.InvariantCulture, DateTimeStyles.None, validUntil) AndAlso
           validFrom.Date > validUntil.Date Then
            Throw New InvalidOperationException("Valid From cannot be after Valid Until.")
        End If
    End Sub

    ''' <summary>
    ''' The code is trimmed, then must match one of these five names exactly, with case.
    ''' </summary>
    Private Shared Function IsOptionBasedQuestionType(typeCode As String) As Boolean
        Select Case If(typeCode, String.Empty).Trim()
            Case "TrueFalse", "MultipleChoice", "MultipleResponse", "Matching", "WordBank"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Each insert gets a fresh GUID in "D" form, revision 1 and an active flag. RETURNING hands
    ''' back the new row ID through ExecuteScalar.
    ''' </summary>
    Private Shared Function InsertQuestion(connection As SqliteConnection, transaction As SqliteTransaction, data As QuestionEditData) As Integer
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "INSERT INTO Questions(Question_UID,Bank_Question_Number,Subject_UID,Question_Type_Code,Question_Text,Difficulty_Level,Default_Score,Question_Date,Valid_From,Valid_Until,Usage_Policy,Question_Status,Revision_Number,Notes,Is_Active,Created_At,Updated_At) VALUES($uid,$number,$subject,$type,$text,$difficulty,$score,$questionDate,$validFrom,$validUntil,$policy,$status,1,$notes,1,CURRENT_TIMESTAMP,CURRENT_TIMESTAMP) RETURNING Question_ID;"
            cmd.Parameters.AddWithValue("$uid", Guid.NewGuid().ToString("D"))
            AddQuestionParameters(cmd, data)
            Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Revision_Number is incremented in SQL rather than taken from data, and Question_UID and
    ''' Is_Active are left as they are. An archived question therefore stays inactive when saved.
    ''' Anything other than exactly one updated row throws, which rolls back the caller's
    ''' transaction.
    ''' </summary>
    Private Shared Sub UpdateQuestion(connection As SqliteConnection, transaction As SqliteTransaction, data As QuestionEditData)
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "UPDATE Questions SET Bank_Question_Number=$number,Subject_UID=$subject,Question_Type_Code=$type,Question_Text=$text,Difficulty_Level=$difficulty,Default_Score=$score,Question_Date=$questionDate,Valid_From=$validFrom,Valid_Until=$validUntil,Usage_Policy=$policy,Question_Status=$status,Notes=$notes,Revision_Number=Revision_Number+1,Updated_At=CURRENT_TIMESTAMP WHERE Question_ID=$id;"
            AddQuestionParameters(cmd, data)
            cmd.Parameters.AddWithValue("$id", data.QuestionId)
            If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The question was not found.")
        End Using
    End Sub

    ''' <summary>
    ''' Shared by insert and update, so both bind the same values. Subject, type and text are
    ''' trimmed. Optional strings pass through ToDbNullable, so blank values become NULL. Policy and
    ''' status are bound unchanged.
    ''' </summary>
    Private Shared Sub AddQuestionParameters(command As SqliteCommand, data As QuestionEditData)
        command.Parameters.AddWithValue("$number", data.BankQuestionNumber)
        command.Parameters.AddWithValue("$subject", data.SubjectUid.Trim())
        command.Parameters.AddWithValue("$type", data.QuestionTypeCode.Trim())
        command.Parameters.AddWithValue("$text", data.QuestionText.Trim())
        command.Parameters.AddWithValue("$difficulty", data.DifficultyLevel)
        command.Parameters.AddWithValue("$score", data.DefaultScore)
        command.Parameters.AddWithValue("$questionDate", ToDbNullable(data.QuestionDate))
        command.Parameters.AddWithValue("$validFrom", ToDbNullable(data.ValidFrom))
        command.Parameters.AddWithValue("$validUntil", ToDbNullable(data.ValidUntil))
        command.Parameters.AddWithValue("$policy", data.UsagePolicy)
        command.Parameters.AddWithValue("$status", data.QuestionStatus)
        command.Parameters.AddWithValue("$notes", ToDbNullable(data.Notes))
    End Sub

    ''' <summary>
    ''' The three deletes run in one command, removing the link rows before the parts and options
    ''' they point to.
    ''' </summary>
    Private Shared Sub ReplaceOptionsAndParts(connection As SqliteConnection, transaction As SqliteTransaction, questionId As Integer, data As QuestionEditData)
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "DELETE FROM QuestionPartCorrectOptions WHERE Question_Part_ID IN (SELECT Question_Part_ID FROM QuestionParts WHERE Question_ID=$id);DELETE FROM QuestionParts WHERE Question_ID=$id;DELETE FROM QuestionOptions WHERE Question_ID=$id;"
            cmd.Parameters.AddWithValue("$id", questionId)
            cmd.ExecuteNonQuery()
        End Using

        ' Maps each option number to its new row ID. Options are inserted before parts so that
        ' each correct-option link can look up its option's row. Sort_Order copies the option
        ' number.
        Dim optionMap As New Dictionary(Of Integer, Integer)()
        For Each optionItem In data.Options
            Using cmd = connection.CreateCommand()
                cmd.Transaction = transaction
                cmd.CommandText = "INSERT INTO QuestionOptions(Question_Option_UID,Question_ID,Option_Number,Option_Code,Option_Text,Sort_Order,Is_Active,Created_At,Updated_At) VALUES($uid,$questionId,$number,$code,$text,$sort,1,CURRENT_TIMESTAMP,CURRENT_TIMESTAMP) RETURNING Question_Option_ID;"
                cmd.Parameters.AddWithValue("$uid", Guid.NewGuid().ToString("D"))
                cmd.Parameters.AddWithValue("$questionId", questionId)
                cmd.Parameters.AddWithValue("$number", optionItem.OptionNumber)
                cmd.Parameters.AddWithValue("$code", ToDbNullable(optionItem.OptionCode))
                cmd.Parameters.AddWithValue("$text", ToDbNullable(optionItem.OptionText))
                cmd.Parameters.AddWithValue("$sort", optionItem.OptionNumber)
                Dim rowId = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                optionMap(optionItem.OptionNumber) = rowId
            End Using
        Next

        For Each part In data.Parts
            Dim partId As Integer
            Using cmd = connection.CreateCommand()
                cmd.Transaction = transaction
                cmd.CommandText = "INSERT INTO QuestionParts(Question_Part_UID,Question_ID,Part_Number,Part_Text,Score_Value,Correct_Text,Correct_Answer_Code,Correct_Answer_Text,Part_Choice_Options_JSON,Is_Active,Created_At,Updated_At) VALUES($uid,$questionId,$number,$text,$score,$legacyCorrect,$correctCode,$correctText,$partOptions,1,CURRENT_TIMESTAMP,CURRENT_TIMESTAMP) RETURNING Question_Part_ID;"
                cmd.Parameters.AddWithValue("$uid", Guid.NewGuid().ToString("D"))
                cmd.Parameters.AddWithValue("$questionId", questionId)
                cmd.Parameters.AddWithValue("$number", part.PartNumber)
                cmd.Parameters.AddWithValue("$text", ToDbNullable(part.PartText))
                cmd.Parameters.AddWithValue("$score", If(part.ScoreValue.HasValue, CType(part.ScoreValue.Value, Object), DBNull.Value))
                ' The legacy Correct_Text column and Correct_Answer_Code receive the same value:
                ' the code when present, otherwise the part's CorrectText.
                cmd.Parameters.AddWithValue("$legacyCorrect", ToDbNullable(GetStoredCorrectAnswer(part)))
                cmd.Parameters.AddWithValue("$correctCode", ToDbNullable(GetStoredCorrectAnswer(part)))
                cmd.Parameters.AddWithValue("$partOptions", If(part.ChoiceOptions IsNot Nothing AndAlso part.ChoiceOptions.Count > 0,
                                                            CType(System.Text.Json.JsonSerializer.Serialize(part.ChoiceOptions), Object),
                                                            DBNull.Value))
                ' The stored text is the correct options' texts joined with " | ", taken from the
                ' part's own choices when it has any. Otherwise it is the typed answer text, then
                ' CorrectText.
                cmd.Parameters.AddWithValue("$correctText", ToDbNullable(GetStoredCorrectAnswerText(part, data.Options)))
                partId = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using
            ' Numbers derived from the stored answer are kept only when they match an option, and
            ' explicit numbers are checked by validation. Every number therefore has an entry in
            ' optionMap.
            For Each correctNumber In ResolveCorrectOptionNumbers(data.Options, part)
                Using cmd = connection.CreateCommand()
                    cmd.Transaction = transaction
                    cmd.CommandText = "INSERT INTO QuestionPartCorrectOptions(Question_Part_ID,Question_Option_ID) VALUES($partId,$optionId);"
                    cmd.Parameters.AddWithValue("$partId", partId)
                    cmd.Parameters.AddWithValue("$optionId", optionMap(correctNumber))
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' Deletes all of the question's period links, then resolves each period to an ID, creating it
    ''' if needed. Periods that resolve to the same ID are linked only once.
    ''' </summary>
    Private Shared Sub ReplaceAllowedPeriods(connection As SqliteConnection, transaction As SqliteTransaction, questionId As Integer, periods As List(Of AllowedPeriodData))
        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "DELETE FROM QuestionAllowedPeriods WHERE Question_ID=$id;"
            cmd.Parameters.AddWithValue("$id", questionId)
            cmd.ExecuteNonQuery()
        End Using

        Dim inserted As New HashSet(Of Integer)()
        For Each period In periods
            Dim periodId = EnsureAcademicPeriod(connection, transaction, period)
            If inserted.Add(periodId) Then
                Using cmd = connection.CreateCommand()
                    cmd.Transaction = transaction
                    cmd.CommandText = "INSERT INTO QuestionAllowedPeriods(Question_ID,Academic_Period_ID) VALUES($questionId,$periodId);"
                    cmd.Parameters.AddWithValue("$questionId", questionId)
                    cmd.Parameters.AddWithValue("$periodId", periodId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Finds an existing period by trimmed year, term and period name, treating NULL as empty, and
    ''' otherwise inserts one. A blank term is stored as NULL, and the IFNULL comparison still finds
    ''' it next time. Active status and start and end values are not part of the match, and an
    ''' existing row's values are not updated.
    ''' </summary>
    Private Shared Function EnsureAcademicPeriod(connection As SqliteConnection, transaction As SqliteTransaction, period As AllowedPeriodData) As Integer
        If String.IsNullOrWhiteSpace(period.AcademicYear) Then
            Throw New InvalidOperationException("Academic year is required for every allowed period.")
        End If

        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "SELECT Academic_Period_ID FROM AcademicPeriods WHERE Academic_Year=$year AND IFNULL(Term_Name,'')=$term AND IFNULL(Period_Name,'')=$period LIMIT 1;"
            cmd.Parameters.AddWithValue("$year", period.AcademicYear.Trim())
            cmd.Parameters.AddWithValue("$term", period.TermName.Trim())
            cmd.Parameters.AddWithValue("$period", period.PeriodName.Trim())
            Dim value = cmd.ExecuteScalar()
            If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            End If
        End Using

        Using cmd = connection.CreateCommand()
            cmd.Transaction = transaction
            cmd.CommandText = "INSERT INTO AcademicPeriods(Academic_Period_UID,Academic_Year,Term_Name,Period_Name,Starts_On,Ends_On,Is_Active) VALUES($uid,$year,$term,$period,$starts,$ends,1) RETURNING Academic_Period_ID;"
            cmd.Parameters.AddWithValue("$uid", Guid.NewGuid().ToString("D"))
            cmd.Parameters.AddWithValue("$year", period.AcademicYear.Trim())
            cmd.Parameters.AddWithValue("$term", ToDbNullable(period.TermName))
            cmd.Parameters.AddWithValue("$period", ToDbNullable(period.PeriodName))
            cmd.Parameters.AddWithValue("$starts", ToDbNullable(period.StartsOn))
            cmd.Parameters.AddWithValue("$ends", ToDbNullable(period.EndsOn))
            Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' IDs of zero or less return before the license check. A question with no usage history rows
    ''' is deleted; a question that has been used is kept, marked inactive and given the Archived
    ''' status. When no row is affected, the method throws and the transaction rolls back.
    ''' </summary>
    Public Shared Sub DeleteOrArchiveQuestion(questionId As Integer)
        If questionId <= 0 Then Return
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Using connection = OpenConnection()
            Using tx = connection.BeginTransaction()
                Try
                    Dim usageCount As Integer
                    Using cmd = connection.CreateCommand()
                        cmd.Transaction = tx
                        cmd.CommandText = "SELECT COUNT(*) FROM QuestionUsageHistory WHERE Question_ID=$id;"
                        cmd.Parameters.AddWithValue("$id", questionId)
                        usageCount = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                    End Using

                    Using cmd = connection.CreateCommand()
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("$id", questionId)
                        If usageCount = 0 Then
                            cmd.CommandText = "DELETE FROM Questions WHERE Question_ID=$id;"
                        Else
                            cmd.CommandText = "UPDATE Questions SET Is_Active=0, Question_Status='Archived', Updated_At=CURRENT_TIMESTAMP WHERE Question_ID=$id;"
                        End If
                        If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("The question was not found.")
                    End Using
                    tx.Commit()
                Catch
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Produces one tag per correct option of each part, with zero-padded numbers: bank number 7,
    ''' part 2, option 3 gives "AM1|Q007|P002|O03". The format strings set a minimum width, so 1234
    ''' prints all four digits. Nothing yields an empty list.
    ''' </summary>
    Public Shared Function BuildAnswerMapPreviewTags(data As QuestionEditData) As List(Of String)
        Dim tags As New List(Of String)()

        If data Is Nothing Then Return tags

        For Each part In data.Parts
            For Each correctNumber In ResolveCorrectOptionNumbers(data.Options, part)
                tags.Add("AM1|Q" & data.BankQuestionNumber.ToString("000", CultureInfo.InvariantCulture) & "|P" & part.PartNumber.ToString("000", CultureInfo.InvariantCulture) & "|O" & correctNumber.ToString("00", CultureInfo.InvariantCulture))
            Next
        Next

        Return tags
    End Function


    ''' <summary>
    ''' The key is the bank number, plus "." and the part number when the question has more than one
    ''' part, followed directly by the answer. Question 15 with one part answered "B" gives "15B",
    ''' and two parts answered "A" and "C,D" give "15.1A" and "15.2C,D". Parts with no resolvable
    ''' answer are skipped.
    ''' </summary>
    Public Shared Function BuildDirectAnswerKeys(data As QuestionEditData) As List(Of String)
        Dim keys As New List(Of String)()

        If data Is Nothing Then Return keys

        For Each part In data.Parts
            Dim value = GetStoredCorrectAnswer(part)
            If String.IsNullOrWhiteSpace(value) Then
                ' When no answer code or text is stored, the answer is built from the resolved
                ' correct options' codes, each blank code replaced by its number.
                value = String.Join(",", ResolveCorrectOptionCodes(data.Options, part))
            End If

            If Not String.IsNullOrWhiteSpace(value) Then
                Dim key = data.BankQuestionNumber.ToString(CultureInfo.InvariantCulture)
                If data.Parts.Count > 1 Then key &= "." & part.PartNumber.ToString(CultureInfo.InvariantCulture)
                keys.Add(key & value.Trim())
            End If
        Next

        Return keys
    End Function

    ''' <summary>
    ''' Prefers the answer code and falls back to CorrectText. The result is trimmed and never
    ''' Nothing.
    ''' </summary>
    Private Shared Function GetStoredCorrectAnswer(part As QuestionPartData) As String
        If part Is Nothing Then Return String.Empty
        If Not String.IsNullOrWhiteSpace(part.CorrectAnswerCode) Then Return part.CorrectAnswerCode.Trim()
        Return If(part.CorrectText, String.Empty).Trim()
    End Function

    Private Shared Function GetStoredCorrectAnswerText(part As QuestionPartData, options As List(Of QuestionOptionData)) As String
        If part Is Nothing Then Return String.Empty

        Dim correctNumbers = ResolveCorrectOptionNumbers(options, part)
        ' A part's own choice list takes precedence over the question's options as the source of
        ' answer texts.
        Dim candidateOptions = If(part.ChoiceOptions IsNot Nothing AndAlso part.ChoiceOptions.Count > 0, part.ChoiceOptions, options)
        If correctNumbers.Count > 0 AndAlso candidateOptions IsNot Nothing Then
            Dim texts As New List(Of String)()
            For Each number In correctNumbers
                Dim matched = candidateOptions.FirstOrDefault(Function(candidate) candidate.OptionNumber = number)
                If matched IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(matched.OptionText) Then
                    texts.Add(matched.OptionText.Trim())
                End If
            Next
            If texts.Count > 0 Then Return String.Join(" | ", texts)
        End If

        If Not String.IsNullOrWhiteSpace(part.CorrectAnswerText) Then Return part.CorrectAnswerText.Trim()
        Return If(part.CorrectText, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Explicit positive numbers win; they are de-duplicated and sorted. Only when there are none
    ''' and options are given is the stored answer parsed. Each token is first tried as an existing
    ''' option number, then as an option code compared without regard to case. With options 1 (code
    ''' A), 2 (B) and 3 (C), the stored text "c, 1" yields [1, 3].
    ''' </summary>
    Private Shared Function ResolveCorrectOptionNumbers(options As List(Of QuestionOptionData), part As QuestionPartData) As List(Of Integer)
        Dim numbers As New List(Of Integer)()
        If part Is Nothing Then Return numbers

        Dim usedNumbers As New HashSet(Of Integer)()
        For Each number In part.CorrectOptionNumbers
            If number > 0 AndAlso usedNumbers.Add(number) Then
                numbers.Add(number)
            End If
        Next

        If numbers.Count > 0 OrElse options Is Nothing Then
            numbers.Sort()
            Return numbers
        End If

        Dim storedAnswer = GetStoredCorrectAnswer(part)
        For Each token In SplitAnswerTokens(storedAnswer)
            Dim numberValue As Integer
            If Integer.TryParse(token, NumberStyles.Integer, CultureInfo.InvariantCulture, numberValue) AndAlso options.Any(Function(optionItem) optionItem.OptionNumber = numberValue) Then
                If usedNumbers.Add(numberValue) Then numbers.Add(numberValue)
                Continue For
            End If

            Dim match = options.FirstOrDefault(Function(optionItem) String.Equals(If(optionItem.OptionCode, String.Empty).Trim(), token, StringComparison.OrdinalIgnoreCase))
            If match IsNot Nothing AndAlso usedNumbers.Add(match.OptionNumber) Then numbers.Add(match.OptionNumber)
        Next

        numbers.Sort()
        Return numbers
    End Function

    ''' <summary>
    ''' Returns each resolved option's trimmed code, with a blank code replaced by its number text,
    ''' in ascending number order.
    ''' </summary>
    Private Shared Function ResolveCorrectOptionCodes(options As List(Of QuestionOptionData), part As QuestionPartData) As List(Of String)
        Dim codes As New List(Of String)()
        If options Is Nothing Then Return codes

        For Each number In ResolveCorrectOptionNumbers(options, part)
            Dim match = options.FirstOrDefault(Function(optionItem) optionItem.OptionNumber = number)
            If match IsNot Nothing Then
                Dim code = If(match.OptionCode, String.Empty).Trim()
                If String.IsNullOrWhiteSpace(code) Then code = number.ToString(CultureInfo.InvariantCulture)
                codes.Add(code)
            End If
        Next

        Return codes
    End Function

    Private Shared Function SplitAnswerTokens(raw As String) As List(Of String)
        If String.IsNullOrWhiteSpace(raw) Then Return New List(Of String)()
        ' The Arabic comma and the semicolon are turned into plain commas before splitting. Tokens
        ' are trimmed and blank ones dropped.
        Return raw.Replace("،", ",").Replace(";", ",").Split(","c).Select(Function(token) token.Trim()).Where(Function(token) Not String.IsNullOrWhiteSpace(token)).ToList()
    End Function

    ''' <summary>
    ''' Loads the question by ID only and sets reason whenever it returns False. Policy names are
    ''' matched exactly with case, and an unrecognised policy allows the question. The date bounds
    ''' are inclusive and skipped when blank or unparseable. For PeriodAndDateRange, the dates are
    ''' checked first and then the periods.
    ''' </summary>
    Public Shared Function IsQuestionAllowed(questionId As Integer, academicYear As String, termName As String, periodName As String, targetDate As DateTime, ByRef reason As String) As Boolean
        reason = String.Empty
        Dim question = LoadQuestion(questionId)
        If question Is Nothing Then
            reason = "Question was not found."
            Return False
        End If

        If question.UsagePolicy = "AlwaysAllowed" Then Return True

        If question.UsagePolicy = "DateRangeOnly" OrElse question.UsagePolicy = "PeriodAndDateRange" Then
            Dim validFrom As DateTime
            If Not String.IsNullOrWhiteSpace(question.ValidFrom) AndAlso DateTime.TryParse(question.ValidFrom, CultureInfo.InvariantCulture, DateTimeStyles.None, validFrom) AndAlso targetDate.Date < validFrom.Date Then
                reason = "Question is before its allowed date range."
                Return False
            End If
            Dim validUntil As DateTime
            If Not String.IsNullOrWhiteSpace(question.ValidUntil) AndAlso DateTime.TryParse(question.ValidUntil, CultureInfo.InvariantCulture, DateTimeStyles.None, validUntil) AndAlso targetDate.Date > validUntil.Date Then
                reason = "Question is after its allowed date range."
                Return False
            End If
        End If

        If question.UsagePolicy = "AllowedPeriodsOnly" OrElse question.UsagePolicy = "PeriodAndDateRange" Then
            ' A period matches only when year, term and period name are all equal after trimming,
            ' ignoring case. An empty AllowedPeriods list therefore always refuses under the two
            ' period policies.
            For Each period In question.AllowedPeriods
                If String.Equals(period.AcademicYear.Trim(), academicYear.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(period.TermName.Trim(), termName.Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(period.PeriodName.Trim(), periodName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            reason = "Question is not allowed in the selected academic period."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns Nothing, empty and whitespace-only text into DBNull, so such values are stored as
    ''' NULL. Other text is trimmed.
    ''' </summary>
    Private Shared Function ToDbNullable(value As String) As Object
        Return If(String.IsNullOrWhiteSpace(value), DirectCast(DBNull.Value, Object), value.Trim())
    End Function
End Class
