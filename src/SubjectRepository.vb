' Manages the Subjects table in a SQLite database through shared methods, each of which opens and
' disposes its own connection from OMRDatabaseManager.OpenConnection. EnsureCommonSubjects seeds a
' built-in list of subject names inside one transaction, inserting only names that no row already
' has, whether active or not. The add, update and deactivate methods consult
' OMRLicenseOperationMonitor first and throw when it blocks the operation. They then trim their
' text, turn blank optional values into NULL and reject a blank name. Subject codes must be unique
' across all rows, while names are checked for duplicates only during seeding. Deactivation clears
' Is_Active, which hides the row from GetActiveSubjects.
Imports Microsoft.Data.Sqlite

Public NotInheritable Class SubjectRepository

#Region "Constructors"

    '************************************************************************
    ' Constructor: SubjectRepository
    '
    ' Purpose:
    '   Prevents the repository class from being instantiated.
    '
    ' Notes:
    '   This class exposes only shared data-access methods.
    '************************************************************************
    Private Sub New()

    End Sub

#End Region

#Region "Public Members"

    '************************************************************************
    ' Sub: EnsureCommonSubjects
    '
    ' Purpose:
    '   Ensures that a comprehensive list of common academic subjects
    '   exists in the Subjects table.
    '
    ' Details:
    '   This procedure checks existing subject names using case-insensitive
    '   and whitespace-insensitive comparisons. Only missing subjects are
    '   inserted to prevent duplicates.
    '
    ' Notes:
    '   This routine is safe to run multiple times and automatically
    '   ignores subjects that already exist in the database.
    '************************************************************************
    Public Shared Sub EnsureCommonSubjects()

        ' The names are plain constants with no surrounding whitespace, so they are compared as
        ' written against trimmed database names. If a name appeared twice in these lists, both
        ' copies would reach the insert loop, and the NOT EXISTS guard would skip the second.
        Dim CommonSubjects As New List(Of String)()

        ' =========================
        ' LANGUAGE AND COMMUNICATION
        ' =========================

        CommonSubjects.AddRange(
            {
                "Arabic Language", "English Language",
                "French Language", "Spanish Language",
                "German Language", "Chinese Language",
                "Japanese Language", "Korean Language",
                "Russian Language", "Turkish Language",
                "Persian Language", "Urdu Language",
                "Hindi Language", "Vietnamese Language",
                "Portuguese Language", "Italian Language",
                "Latin Language", "Sign Language",
                "Reading", "Writing", "Grammar", "Spelling",
                "Literature", "Creative Writing", "Public Speaking"
            }
        )

        ' =========================
        ' MATHEMATICS
        ' =========================

        CommonSubjects.AddRange(
            {
                "Mathematics", "Arithmetic", "Algebra",
                "Geometry", "Trigonometry", "Calculus",
                "Statistics", "Probability",
                "Discrete Mathematics", "Applied Mathematics",
                "Mental Mathematics"
            }
        )

        ' =========================
        ' SCIENCE
        ' =========================

        CommonSubjects.AddRange(
            {
                "Science", "General Science",
                "Physics", "Chemistry", "Biology",
                "Earth Science", "Environmental Science",
                "Geology", "Astronomy", "Ecology",
                "Genetics", "Microbiology",
                "Anatomy", "Physiology",
                "Biochemistry", "Botany", "Zoology"
            }
        )

        ' =========================
        ' SOCIAL STUDIES
        ' =========================

        CommonSubjects.AddRange(
            {
                "Social Studies", "History", "World History",
                "Saudi History", "Islamic History",
                "Geography", "Human Geography",
                "Civics", "Citizenship Education",
                "Economics", "Political Science",
                "Sociology", "Psychology", "Philosophy",
                "Logic", "Anthropology", "Archaeology",
                "Critical Thinking"
            }
        )

        ' =========================
        ' ISLAMIC AND RELIGIOUS STUDIES
        ' =========================

        CommonSubjects.AddRange(
            {
                "Islamic Studies", "Quran", "Quran Recitation",
                "Tajweed", "Tafsir", "Hadith", "Fiqh",
                "Aqidah", "Seerah", "Religious Education",
                "Ethics"
            }
        )

        ' =========================
        ' COMPUTER SCIENCE AND TECHNOLOGY
        ' =========================

        CommonSubjects.AddRange(
            {
                "Computer Science", "Information Technology",
                "Digital Skills", "Programming",
                "Computer Applications", "Artificial Intelligence",
                "Robotics", "Cybersecurity", "Data Science",
                "Computer Networks", "Database Systems",
                "Web Development"
            }
        )

        ' =========================
        ' ARTS AND CREATIVITY
        ' =========================

        CommonSubjects.AddRange(
            {
                "Art", "Fine Arts", "Visual Arts", "Music",
                "Drama", "Theatre", "Photography", "Design",
                "Graphic Design", "Media Studies", "Calligraphy",
                "Media Literacy"
            }
        )

        ' =========================
        ' PHYSICAL EDUCATION AND LIFE SKILLS
        ' =========================

        CommonSubjects.AddRange(
            {
                "Physical Education", "Health Education",
                "Nutrition", "First Aid", "Life Skills",
                "Family and Consumer Sciences",
                "Home Economics", "Study Skills",
                "Communication Skills"
            }
        )

        ' =========================
        ' BUSINESS AND VOCATIONAL SUBJECTS
        ' =========================

        CommonSubjects.AddRange(
            {
                "Business Studies", "Accounting", "Finance",
                "Marketing", "Entrepreneurship", "Management",
                "Commerce", "Law", "Tourism", "Hospitality",
                "Agriculture", "Engineering",
                "Mechanical Engineering", "Electrical Engineering",
                "Civil Engineering", "Architecture",
                "Electronics", "Automotive Technology",
                "Vocational Education", "Technical Education",
                "Career Education"
            }
        )

        ' =========================
        ' ADDITIONAL COMMON SUBJECTS
        ' =========================

        CommonSubjects.AddRange(
            {
                "Research Methods",
                "Library and Information Science",
                "Special Education",
                "Early Childhood Education",
                "Educational Technology"
            }
        )

        ' One connection serves both the read of existing names and the inserts, so the name set
        ' and the writes come from the same database.
        Using Connection = OMRDatabaseManager.OpenConnection()

            ' OrdinalIgnoreCase makes 'mathematics' and 'MATHEMATICS' match the candidate
            ' 'Mathematics'. Names are trimmed before being added, so ' Physics ' in the table
            ' also matches.
            Dim ExistingSubjectNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Using Command = Connection.CreateCommand()

                ' There is no Is_Active filter, so a deactivated subject still counts as existing
                ' and seeding never re-creates it.
                Command.CommandText = "SELECT Subject_Name FROM Subjects;"

                Using Reader = Command.ExecuteReader()

                    While Reader.Read()

                        ' NULL names are skipped so they never enter the set.
                        If Not Reader.IsDBNull(0) Then
                            ExistingSubjectNames.Add(Reader.GetString(0).Trim())
                        End If

                    End While

                End Using

            End Using

            Dim SubjectsToInsert As New List(Of String)()

            ' Filtering in memory first lets the method return without any write or license call
            ' when every common subject already exists.
            For Each Candidate As String In CommonSubjects
                If Not ExistingSubjectNames.Contains(Candidate) Then
                    SubjectsToInsert.Add(Candidate)
                End If
            Next

            ' Returning here keeps repeat calls free of license observation and of an empty
            ' transaction.
            If SubjectsToInsert.Count = 0 Then
                Return
            End If

            ' License read-only enforcement: seeding default subjects is a create operation.
            OMRLicenseOperationMonitor.Observe(
                OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
                "Subjects.SeedDefaults")

            ' Unlike the other writes, a blocked seed returns quietly instead of throwing, so the
            ' caller sees no error and no subjects are inserted.
            If OMRLicenseOperationMonitor.TryBlockOperation(
                OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
                "Subjects.SeedDefaults") Then
                Return
            End If

            ' All inserts share one transaction. Either every missing subject is committed, or, if
            ' an insert throws before Commit, disposing the uncommitted transaction rolls them all
            ' back.
            Using Transaction = Connection.BeginTransaction()

                Using Command = Connection.CreateCommand()

                    ' Microsoft.Data.Sqlite requires a command on a connection with a pending
                    ' transaction to be enlisted in it, so this assignment is needed before
                    ' executing.
                    Command.Transaction = Transaction

                    ' INSERT ... SELECT with WHERE NOT EXISTS inserts nothing when a row with a
                    ' matching trimmed name exists, which repeats the in-memory check inside the
                    ' transaction. NOCASE folds only ASCII letters, which is narrower than the
                    ' OrdinalIgnoreCase set above, but the seeded names are plain ASCII. Code and
                    ' description are stored as NULL.
                    Command.CommandText =
                        "INSERT INTO Subjects (" &
                        "Subject_UID, Subject_Code, Subject_Name, Subject_Description, Is_Active, Created_At, Updated_At" &
                        ") " &
                        "SELECT $uid, NULL, $name, NULL, 1, CURRENT_TIMESTAMP, CURRENT_TIMESTAMP " &
                        "WHERE NOT EXISTS (" &
                        "SELECT 1 FROM Subjects WHERE TRIM(Subject_Name) = $name COLLATE NOCASE" &
                        ");"

                    ' Both parameters are created once with a Text type, and only their values
                    ' change per row, so one command serves every insert.
                    Dim UidParameter As SqliteParameter = Command.Parameters.Add("$uid", SqliteType.Text)
                    Dim NameParameter As SqliteParameter = Command.Parameters.Add("$name", SqliteType.Text)

                    For Each SubjectName As String In SubjectsToInsert

                        ' Each seeded subject gets its own new GUID string, in the same 'D' format
                        ' that AddSubject uses.
                        UidParameter.Value = Guid.NewGuid().ToString("D")
                        NameParameter.Value = SubjectName

                        ' The affected-row count is ignored, so a row skipped by NOT EXISTS is not
                        ' an error.
                        Command.ExecuteNonQuery()

                    Next

                End Using

                ' Commit is reached only after every insert has run without throwing.
                Transaction.Commit()

            End Using

        End Using

    End Sub

    '************************************************************************
    ' Function: GetActiveSubjects
    '
    ' Purpose:
    '   Retrieves active subjects from the database.
    '
    ' Returns:
    '   A list of active subject records.
    '************************************************************************
    Public Shared Function GetActiveSubjects() As List(Of SubjectRecord)

        ' Rows are added in ORDER BY order. When no subjects are active, the method returns an
        ' empty list.
        Dim Subjects As New List(Of SubjectRecord)()

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The ordinals read below follow this column list, from 0 for Subject_ID to 7 for
                ' Updated_At. Sorting is by name only and ignores case for ASCII letters.
                Command.CommandText =
                    "SELECT " &
                    "    Subject_ID, " &
                    "    Subject_UID, " &
                    "    Subject_Code, " &
                    "    Subject_Name, " &
                    "    Subject_Description, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    "FROM Subjects " &
                    "WHERE Is_Active = 1 " &
                    "ORDER BY Subject_Name COLLATE NOCASE;"

                Using Reader = Command.ExecuteReader()

                    While Reader.Read()

                        ' Subject_Code and Subject_Description go through GetNullableString
                        ' because seeding and blank input store them as NULL. The UID, name and
                        ' timestamps are read without a NULL check. IsActive is True only for a
                        ' stored 1.
                        Dim Subject As New SubjectRecord() With {
                            .SubjectID = Reader.GetInt32(0),
                            .SubjectUID = Reader.GetString(1),
                            .SubjectCode = GetNullableString(Reader, 2),
                            .SubjectName = Reader.GetString(3),
                            .SubjectDescription = GetNullableString(Reader, 4),
                            .IsActive = Reader.GetInt32(5) = 1,
                            .CreatedAt = Reader.GetString(6),
                            .UpdatedAt = Reader.GetString(7)
                        }

                        Subjects.Add(Subject)

                    End While

                End Using

            End Using
        End Using

        Return Subjects

    End Function

    '************************************************************************
    ' Function: AddSubject
    '
    ' Purpose:
    '   Adds a new subject.
    '
    ' Parameters:
    '   SubjectName:
    '       The required subject name.
    '
    '   SubjectCode:
    '       The optional subject code.
    '
    '   SubjectDescription:
    '       The optional subject description.
    '
    ' Returns:
    '   The new subject ID.
    '
    ' Notes:
    '   SubjectCode is unique in the database. Empty values are stored as NULL.
    '************************************************************************
    Public Shared Function AddSubject(
        ByVal subjectName As String,
        ByVal subjectCode As String,
        ByVal subjectDescription As String) As Integer

        ' License read-only enforcement: Add requires CreateNew capability.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Subjects.Add")

        ' The license check comes before any validation, so a blocked add throws the block
        ' explanation even for an empty name.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Subjects.Add") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        Dim SubjectIDResult As Integer

        ' For example, ' Algebra ' is stored as 'Algebra', while Nothing or '  ' throws
        ' ArgumentException before any database work.
        Dim NormalizedSubjectName = NormalizeRequiredText(
            value:=subjectName,
            errorMessage:="Subject name is required.")

        ' A blank code becomes Nothing and is stored as NULL. The uniqueness check below then
        ' returns False, so any number of subjects can have no code.
        Dim NormalizedSubjectCode = NormalizeOptionalText(
            value:=subjectCode)

        Dim NormalizedSubjectDescription = NormalizeOptionalText(
            value:=subjectDescription)

        ' Codes are checked against all rows, active or not, so a code held by a deactivated
        ' subject cannot be reused. Matching uses the trimmed code.
        If SubjectCodeExists(NormalizedSubjectCode) Then

            Throw New InvalidOperationException(
                "The subject code is already in use.")

        End If

        ' The 'D' format gives the hyphenated 36-character form stored in Subject_UID.
        Dim SubjectUID = Guid.NewGuid().ToString("D")

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The subject starts active with SQLite-set timestamps. RETURNING Subject_ID lets
                ' ExecuteScalar return the new key from the same statement.
                Command.CommandText =
                    "INSERT INTO Subjects ( " &
                    "    Subject_UID, " &
                    "    Subject_Code, " &
                    "    Subject_Name, " &
                    "    Subject_Description, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    ") VALUES ( " &
                    "    $subjectUID, " &
                    "    $subjectCode, " &
                    "    $subjectName, " &
                    "    $subjectDescription, " &
                    "    1, " &
                    "    CURRENT_TIMESTAMP, " &
                    "    CURRENT_TIMESTAMP " &
                    ") RETURNING Subject_ID;"

                Command.Parameters.AddWithValue("$subjectUID", SubjectUID)
                ' ToDatabaseValue binds Nothing as DBNull.Value, so blank codes and descriptions
                ' are written as SQL NULL.
                Command.Parameters.AddWithValue(
                    "$subjectCode",
                    ToDatabaseValue(NormalizedSubjectCode))
                Command.Parameters.AddWithValue(
                    "$subjectName",
                    NormalizedSubjectName)
                Command.Parameters.AddWithValue(
                    "$subjectDescription",
                    ToDatabaseValue(NormalizedSubjectDescription))

                ' A Nothing or DBNull result is treated as a failed insert and throws instead of
                ' returning an ID.
                Dim ResultValue = Command.ExecuteScalar()

                If ResultValue Is Nothing OrElse
                   ResultValue Is DBNull.Value Then

                    Throw New InvalidOperationException(
                        "The new subject ID could not be retrieved.")

                End If

                ' SQLite returns the key as Int64, and Convert.ToInt32 throws OverflowException if
                ' it exceeds Int32.MaxValue.
                SubjectIDResult = Convert.ToInt32(ResultValue)

            End Using
        End Using

        Return SubjectIDResult

    End Function

    '************************************************************************
    ' Sub: UpdateSubject
    '
    ' Purpose:
    '   Updates an existing subject.
    '
    ' Parameters:
    '   SubjectID:
    '       The subject ID to update.
    '
    '   SubjectName:
    '       The required subject name.
    '
    '   SubjectCode:
    '       The optional subject code.
    '
    '   SubjectDescription:
    '       The optional subject description.
    '************************************************************************
    Public Shared Sub UpdateSubject(
        ByVal subjectID As Integer,
        ByVal subjectName As String,
        ByVal subjectCode As String,
        ByVal subjectDescription As String)

        ' License read-only enforcement: Update requires ModifyExisting.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "Subjects.Update")

        ' Here the license check precedes the ID guard, so a blocked call with ID 0 reports the
        ' block explanation rather than ArgumentOutOfRangeException.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "Subjects.Update") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        ' IDs of zero or less are rejected before any query runs.
        If subjectID <= 0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(subjectID),
                "The subject ID is invalid.")

        End If

        Dim NormalizedSubjectName = NormalizeRequiredText(
            value:=subjectName,
            errorMessage:="Subject name is required.")

        Dim NormalizedSubjectCode = NormalizeOptionalText(
            value:=subjectCode)

        Dim NormalizedSubjectDescription = NormalizeOptionalText(
            value:=subjectDescription)

        ' Excluding subjectID lets a subject keep its own code. For example, if subject 3 has
        ' 'MATH1', updating 3 with 'MATH1' passes, while updating 4 with 'MATH1' throws.
        If SubjectCodeExists(
                subjectCode:=NormalizedSubjectCode,
                excludedSubjectID:=subjectID) Then

            Throw New InvalidOperationException(
                "The subject code is assigned to another subject.")

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' All three editable columns are overwritten, so passing Nothing or a blank code
                ' or description clears it to NULL. The WHERE clause has no Is_Active condition,
                ' so inactive subjects can still be edited.
                Command.CommandText =
                    "UPDATE Subjects SET " &
                    "    Subject_Code = $subjectCode, " &
                    "    Subject_Name = $subjectName, " &
                    "    Subject_Description = $subjectDescription, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Subject_ID = $subjectID;"

                Command.Parameters.AddWithValue(
                    "$subjectCode",
                    ToDatabaseValue(NormalizedSubjectCode))
                Command.Parameters.AddWithValue(
                    "$subjectName",
                    NormalizedSubjectName)
                Command.Parameters.AddWithValue(
                    "$subjectDescription",
                    ToDatabaseValue(NormalizedSubjectDescription))
                Command.Parameters.AddWithValue(
                    "$subjectID",
                    subjectID)

                ' An affected count of 0 means no subject has this ID. The exception follows a
                ' statement that changed nothing.
                Dim AffectedRowCount = Command.ExecuteNonQuery()

                If AffectedRowCount <> 1 Then

                    Throw New InvalidOperationException(
                        "The requested subject was not found.")

                End If

            End Using
        End Using

    End Sub

    '************************************************************************
    ' Sub: DeactivateSubject
    '
    ' Purpose:
    '   Deactivates an existing subject.
    '
    ' Parameters:
    '   SubjectID:
    '       The subject ID to deactivate.
    '************************************************************************
    Public Shared Sub DeactivateSubject(ByVal subjectID As Integer)

        ' License read-only enforcement: Deactivate is treated
        ' as the delete/deactivate operation in this workflow.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "Subjects.Deactivate")

        ' Deactivation is checked against the DeleteExisting kind, so whatever blocks deletes also
        ' blocks this soft delete.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "Subjects.Deactivate") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        If subjectID <= 0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(subjectID),
                "The subject ID is invalid.")

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' Only Is_Active and Updated_At change. The Is_Active = 1 condition makes a repeat
                ' call affect 0 rows and throw, so Updated_At is not bumped on an already inactive
                ' subject.
                Command.CommandText =
                    "UPDATE Subjects SET " &
                    "    Is_Active = 0, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Subject_ID = $subjectID " &
                    "  AND Is_Active = 1;"

                Command.Parameters.AddWithValue(
                    "$subjectID",
                    subjectID)

                Dim AffectedRowCount = Command.ExecuteNonQuery()

                ' One message covers both a missing ID and an already inactive subject, because an
                ' affected count of 0 cannot tell them apart.
                If AffectedRowCount <> 1 Then

                    Throw New InvalidOperationException(
                        "The subject was not found or is already inactive.")

                End If

            End Using
        End Using

    End Sub

    '************************************************************************
    ' Function: SubjectCodeExists
    '
    ' Purpose:
    '   Checks whether a subject code is already used.
    '
    ' Parameters:
    '   SubjectCode:
    '       The subject code to check.
    '
    '   ExcludedSubjectID:
    '       Optional subject ID to exclude from the check.
    '
    ' Returns:
    '   True when the subject code exists.
    '************************************************************************
    Public Shared Function SubjectCodeExists(
        ByVal subjectCode As String,
        Optional ByVal excludedSubjectID As Integer? = Nothing) As Boolean

        Dim Exists As Boolean
        ' The code is trimmed here as well, so ' MATH1 ' is looked up as 'MATH1' when called from
        ' outside the class.
        Dim NormalizedSubjectCode = NormalizeOptionalText(subjectCode)

        ' A missing code means no conflict, so blank codes never collide with each other.
        If NormalizedSubjectCode Is Nothing Then

            Return False

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The two queries differ only in the Subject_ID exclusion, and neither filters on
                ' Is_Active.
                If excludedSubjectID.HasValue Then

                    Command.CommandText =
                        "SELECT EXISTS ( " &
                        "    SELECT 1 " &
                        "    FROM Subjects " &
                        "    WHERE Subject_Code = $subjectCode " &
                        "      AND Subject_ID <> $excludedSubjectID " &
                        ");"

                    ' This parameter is bound only in this branch, because only this query has the
                    ' $excludedSubjectID placeholder.
                    Command.Parameters.AddWithValue(
                        "$excludedSubjectID",
                        excludedSubjectID.Value)

                Else

                    Command.CommandText =
                        "SELECT EXISTS ( " &
                        "    SELECT 1 " &
                        "    FROM Subjects " &
                        "    WHERE Subject_Code = $subjectCode " &
                        ");"

                End If

                Command.Parameters.AddWithValue(
                    "$subjectCode",
                    NormalizedSubjectCode)

                ' SELECT EXISTS yields the integer 0 or 1, and comparing with 1 turns it into the
                ' Boolean result.
                Exists =
                    Convert.ToInt32(Command.ExecuteScalar()) = 1

            End Using
        End Using

        Return Exists

    End Function

#End Region

#Region "Private Members"

    '************************************************************************
    ' Function: NormalizeRequiredText
    '
    ' Purpose:
    '   Normalizes required text values and validates them.
    '
    ' Parameters:
    '   Value:
    '       The text to normalize.
    '
    '   ErrorMessage:
    '       The exception message used when the value is empty.
    '
    ' Returns:
    '   The normalized non-empty text.
    '************************************************************************
    Private Shared Function NormalizeRequiredText(
        ByVal value As String,
        ByVal errorMessage As String) As String

        ' Nothing becomes an empty string before Trim, so a missing name and a whitespace-only
        ' name both fail the length test below.
        Dim NormalizedValue = If(value, String.Empty).Trim()

        If NormalizedValue.Length = 0 Then

            Throw New ArgumentException(errorMessage)

        End If

        Return NormalizedValue

    End Function

    '************************************************************************
    ' Function: NormalizeOptionalText
    '
    ' Purpose:
    '   Normalizes optional text values.
    '
    ' Parameters:
    '   Value:
    '       The optional text to normalize.
    '
    ' Returns:
    '   Nothing when the value is empty; otherwise the normalized text.
    '************************************************************************
    Private Shared Function NormalizeOptionalText(ByVal value As String) As String

        ' Any blank input, including Nothing, returns Nothing, so callers test a single value for
        ' a value not provided. Non-blank text is trimmed, so ' Math ' becomes 'Math'.
        If String.IsNullOrWhiteSpace(value) Then

            Return Nothing

        End If

        Return value.Trim()

    End Function

    '************************************************************************
    ' Function: ToDatabaseValue
    '
    ' Purpose:
    '   Converts an optional .NET string to a database value.
    '
    ' Parameters:
    '   Value:
    '       The string value to convert.
    '
    ' Returns:
    '   DBNull.Value when the string is Nothing; otherwise the string.
    '************************************************************************
    Private Shared Function ToDatabaseValue(ByVal value As String) As Object

        ' Nothing is the only value mapped to DBNull.Value. Callers pass results of
        ' NormalizeOptionalText, which never produces an empty string.
        If value Is Nothing Then

            Return DBNull.Value

        End If

        Return value

    End Function

    '************************************************************************
    ' Function: GetNullableString
    '
    ' Purpose:
    '   Reads an optional string value from a SQLite data reader.
    '
    ' Parameters:
    '   Reader:
    '       The SQLite data reader.
    '
    '   Ordinal:
    '       The column ordinal to read.
    '
    ' Returns:
    '   Nothing for NULL values; otherwise the string value.
    '************************************************************************
    Private Shared Function GetNullableString(
        ByVal reader As SqliteDataReader,
        ByVal ordinal As Integer) As String

        ' NULL columns return Nothing after the IsDBNull test, and other values are read as text
        ' with GetString.
        If reader.IsDBNull(ordinal) Then

            Return Nothing

        End If

        Return reader.GetString(ordinal)

    End Function

#End Region

End Class
