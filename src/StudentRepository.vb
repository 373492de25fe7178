' Reads and writes rows of the Students table in a SQLite database through shared methods, and
' each method opens its own connection from OMRDatabaseManager.OpenConnection and disposes it
' before returning. Each write trims its text input, turns blank optional values into NULL and
' rejects a blank name. Each write also consults OMRLicenseOperationMonitor and throws before its
' SQL runs when the operation is blocked. Add and update also check the student number against
' active rows. Deactivation is a soft delete that clears Is_Active, and both GetActiveStudents and
' the number check ignore such rows. Reads map columns by ordinal into StudentRecord objects.
Imports Microsoft.Data.Sqlite

Public NotInheritable Class StudentRepository

#Region "Constructors"

    '************************************************************************
    ' Constructor: StudentRepository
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
    ' Function: GetActiveStudents
    '
    ' Purpose:
    '   Retrieves active students from the database.
    '
    ' Returns:
    '   A list of active student records.
    '************************************************************************
    Public Shared Function GetActiveStudents() As List(Of StudentRecord)

        ' Rows are added in reader order, so the list keeps the SQL ORDER BY. When no active rows
        ' exist, the method returns an empty list, not Nothing.
        Dim Students As New List(Of StudentRecord)()

        ' Connection, command and reader sit in nested Using blocks, so all three are disposed
        ' even when a column read throws. The returned list holds only plain StudentRecord
        ' objects.
        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The column order here fixes the ordinals read below, from 0 for Student_ID to 10
                ' for Updated_At, so adding or moving a column means renumbering every Reader
                ' call. NOCASE folds only ASCII letters, so 'ali' and 'Ali' sort together, while
                ' non-ASCII case differences do not.
                Command.CommandText =
                    "SELECT " &
                    "    Student_ID, " &
                    "    Student_UID, " &
                    "    Student_Number, " &
                    "    Student_Name, " &
                    "    Seat_Number, " &
                    "    Grade_Name, " &
                    "    Class_Name, " &
                    "    School_Name, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    "FROM Students " &
                    "WHERE Is_Active = 1 " &
                    "ORDER BY " &
                    "    Student_Name COLLATE NOCASE, " &
                    "    Grade_Name COLLATE NOCASE, " &
                    "    Class_Name COLLATE NOCASE;"

                Using Reader = Command.ExecuteReader()

                    While Reader.Read()

                        ' Student_UID, Student_Name, Created_At and Updated_At are read without a
                        ' NULL check, while the other text columns go through GetNullableString.
                        ' IsActive is True only for a stored 1, and because of the WHERE filter
                        ' every record built here has it True. The timestamps stay as the text
                        ' SQLite's CURRENT_TIMESTAMP wrote.
                        Dim Student As New StudentRecord() With {
                            .StudentID = Reader.GetInt32(0),
                            .StudentUID = Reader.GetString(1),
                            .StudentNumber = GetNullableString(Reader, 2),
                            .StudentName = Reader.GetString(3),
                            .SeatNumber = GetNullableString(Reader, 4),
                            .GradeName = GetNullableString(Reader, 5),
                            .ClassName = GetNullableString(Reader, 6),
                            .SchoolName = GetNullableString(Reader, 7),
                            .IsActive = Reader.GetInt32(8) = 1,
                            .CreatedAt = Reader.GetString(9),
                            .UpdatedAt = Reader.GetString(10)
                        }

                        Students.Add(Student)

                    End While

                End Using

            End Using
        End Using

        Return Students

    End Function

    '************************************************************************
    ' Function: AddStudent
    '
    ' Purpose:
    '   Adds a new student.
    '
    ' Parameters:
    '   StudentNumber:
    '       Optional internal student number.
    '
    '   StudentName:
    '       Required student name.
    '
    '   SeatNumber:
    '       Optional seat number.
    '
    '   GradeName:
    '       Optional grade name.
    '
    '   ClassName:
    '       Optional class name.
    '
    '   SchoolName:
    '       Optional school name.
    '
    ' Returns:
    '   The new student ID.
    '************************************************************************
    Public Shared Function AddStudent(
        ByVal studentNumber As String,
        ByVal studentName As String,
        ByVal seatNumber As String,
        ByVal gradeName As String,
        ByVal className As String,
        ByVal schoolName As String) As Integer

        ' This is assigned inside the Using blocks and returned after they close, so the
        ' connection is disposed before the caller gets the ID.
        Dim StudentIDResult As Integer

        ' For example, ' S-100 ' becomes 'S-100', while '' or '   ' becomes Nothing. Nothing is
        ' later stored as NULL and skips the duplicate check.
        Dim NormalizedStudentNumber = NormalizeOptionalText(studentNumber)

        ' A Nothing or whitespace-only name throws ArgumentException with this message before any
        ' database work.
        Dim NormalizedStudentName = NormalizeRequiredText(
            value:=studentName,
            errorMessage:="Student name is required.")

        Dim NormalizedSeatNumber = NormalizeOptionalText(seatNumber)
        Dim NormalizedGradeName = NormalizeOptionalText(gradeName)
        Dim NormalizedClassName = NormalizeOptionalText(className)
        Dim NormalizedSchoolName = NormalizeOptionalText(schoolName)

        ' This runs before the license check, so a duplicate number reports this error even when
        ' creating would also be blocked. Only active students count, so a number held by a
        ' deactivated student can be assigned again.
        If StudentNumberExists(NormalizedStudentNumber) Then

            Throw New InvalidOperationException(
                "The student number is already assigned to another student.")

        End If

        ' License read-only enforcement: Add requires CreateNew capability.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Students.Add")

        ' When the monitor blocks creation, the method throws with the monitor's explanation text
        ' and writes no row. Observe and TryBlockOperation receive the same kind and label string.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Students.Add") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        ' Format 'D' gives the hyphenated 36-character form, which is stored as Student_UID and
        ' later read back with GetString.
        Dim StudentUID = Guid.NewGuid().ToString("D")

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' New rows always start active, with both timestamps set by SQLite at insert time.
                ' RETURNING Student_ID hands the generated key back through ExecuteScalar, so no
                ' second query is needed.
                Command.CommandText =
                    "INSERT INTO Students ( " &
                    "    Student_UID, " &
                    "    Student_Number, " &
                    "    Student_Name, " &
                    "    Seat_Number, " &
                    "    Grade_Name, " &
                    "    Class_Name, " &
                    "    School_Name, " &
                    "    Is_Active, " &
                    "    Created_At, " &
                    "    Updated_At " &
                    ") VALUES ( " &
                    "    $studentUID, " &
                    "    $studentNumber, " &
                    "    $studentName, " &
                    "    $seatNumber, " &
                    "    $gradeName, " &
                    "    $className, " &
                    "    $schoolName, " &
                    "    1, " &
                    "    CURRENT_TIMESTAMP, " &
                    "    CURRENT_TIMESTAMP " &
                    ") RETURNING Student_ID;"

                Command.Parameters.AddWithValue("$studentUID", StudentUID)
                ' Optional fields pass through ToDatabaseValue, so a Nothing from normalization is
                ' bound as DBNull.Value and written as SQL NULL.
                Command.Parameters.AddWithValue(
                    "$studentNumber",
                    ToDatabaseValue(NormalizedStudentNumber))
                ' The name is bound directly because NormalizeRequiredText never returns Nothing.
                Command.Parameters.AddWithValue(
                    "$studentName",
                    NormalizedStudentName)
                Command.Parameters.AddWithValue(
                    "$seatNumber",
                    ToDatabaseValue(NormalizedSeatNumber))
                Command.Parameters.AddWithValue(
                    "$gradeName",
                    ToDatabaseValue(NormalizedGradeName))
                Command.Parameters.AddWithValue(
                    "$className",
                    ToDatabaseValue(NormalizedClassName))
                Command.Parameters.AddWithValue(
                    "$schoolName",
                    ToDatabaseValue(NormalizedSchoolName))

                ' ExecuteScalar returns the first column of the first RETURNING row. A Nothing or
                ' DBNull result is treated as a failed insert.
                Dim ResultValue = Command.ExecuteScalar()

                If ResultValue Is Nothing OrElse
                   ResultValue Is DBNull.Value Then

                    Throw New InvalidOperationException(
                        "The new student ID could not be retrieved.")

                End If

                ' Convert.ToInt32 is needed because SQLite integers come back as Int64. An ID
                ' above Int32.MaxValue would throw OverflowException here.
                StudentIDResult = Convert.ToInt32(ResultValue)

            End Using
        End Using

        Return StudentIDResult

    End Function

    '************************************************************************
    ' Sub: UpdateStudent
    '
    ' Purpose:
    '   Updates an existing student.
    '
    ' Parameters:
    '   StudentID:
    '       The student ID to update.
    '
    '   StudentNumber:
    '       Optional internal student number.
    '
    '   StudentName:
    '       Required student name.
    '
    '   SeatNumber:
    '       Optional seat number.
    '
    '   GradeName:
    '       Optional grade name.
    '
    '   ClassName:
    '       Optional class name.
    '
    '   SchoolName:
    '       Optional school name.
    '************************************************************************
    Public Shared Sub UpdateStudent(
        ByVal studentID As Integer,
        ByVal studentNumber As String,
        ByVal studentName As String,
        ByVal seatNumber As String,
        ByVal gradeName As String,
        ByVal className As String,
        ByVal schoolName As String)

        ' Zero and negative IDs are rejected before the license check, so an invalid ID always
        ' reports ArgumentOutOfRangeException.
        If studentID <= 0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(studentID),
                "The student ID is invalid.")

        End If

        ' License read-only enforcement: Update requires ModifyExisting.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "Students.Update")

        ' A blocked update throws here, before normalization, so a blocked call with an empty name
        ' reports the block rather than the missing name.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "Students.Update") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        Dim NormalizedStudentNumber = NormalizeOptionalText(studentNumber)

        Dim NormalizedStudentName = NormalizeRequiredText(
            value:=studentName,
            errorMessage:="Student name is required.")

        Dim NormalizedSeatNumber = NormalizeOptionalText(seatNumber)
        Dim NormalizedGradeName = NormalizeOptionalText(gradeName)
        Dim NormalizedClassName = NormalizeOptionalText(className)
        Dim NormalizedSchoolName = NormalizeOptionalText(schoolName)

        ' Passing studentID excludes the row being edited. For example, if active student 7 holds
        ' 'S-100', updating 7 with 'S-100' passes, while updating 8 with 'S-100' throws. A Nothing
        ' number skips the check.
        If StudentNumberExists(NormalizedStudentNumber, studentID) Then

            Throw New InvalidOperationException(
                "The student number is assigned to another student.")

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' Every editable column is overwritten, so passing Nothing or blank for an
                ' optional field clears it to NULL. Is_Active is not in the WHERE clause, so
                ' inactive students can still be updated.
                Command.CommandText =
                    "UPDATE Students SET " &
                    "    Student_Number = $studentNumber, " &
                    "    Student_Name = $studentName, " &
                    "    Seat_Number = $seatNumber, " &
                    "    Grade_Name = $gradeName, " &
                    "    Class_Name = $className, " &
                    "    School_Name = $schoolName, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Student_ID = $studentID;"

                Command.Parameters.AddWithValue(
                    "$studentNumber",
                    ToDatabaseValue(NormalizedStudentNumber))
                Command.Parameters.AddWithValue(
                    "$studentName",
                    NormalizedStudentName)
                Command.Parameters.AddWithValue(
                    "$seatNumber",
                    ToDatabaseValue(NormalizedSeatNumber))
                Command.Parameters.AddWithValue(
                    "$gradeName",
                    ToDatabaseValue(NormalizedGradeName))
                Command.Parameters.AddWithValue(
                    "$className",
                    ToDatabaseValue(NormalizedClassName))
                Command.Parameters.AddWithValue(
                    "$schoolName",
                    ToDatabaseValue(NormalizedSchoolName))
                Command.Parameters.AddWithValue(
                    "$studentID",
                    studentID)

                ' An affected count of 0 means no row has this ID. The exception is raised after a
                ' statement that changed nothing.
                Dim AffectedRowCount = Command.ExecuteNonQuery()

                If AffectedRowCount <> 1 Then

                    Throw New InvalidOperationException(
                        "The requested student was not found.")

                End If

            End Using
        End Using

    End Sub

    '************************************************************************
    ' Sub: DeactivateStudent
    '
    ' Purpose:
    '   Deactivates an existing student.
    '
    ' Parameters:
    '   StudentID:
    '       The student ID to deactivate.
    '************************************************************************
    Public Shared Sub DeactivateStudent(ByVal studentID As Integer)

        ' This is the same ID guard as in UpdateStudent, applied before the license check.
        If studentID <= 0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(studentID),
                "The student ID is invalid.")

        End If

        ' License read-only enforcement: Deactivate is treated
        ' as the delete/deactivate operation in this workflow.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "Students.Deactivate")

        ' Deactivation uses the DeleteExisting kind, so whatever blocks deletes also blocks this
        ' soft delete.
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "Students.Deactivate") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The row stays, and only Is_Active and Updated_At change. The Is_Active = 1
                ' condition makes a second call on the same student affect 0 rows and throw,
                ' instead of bumping Updated_At again.
                Command.CommandText =
                    "UPDATE Students SET " &
                    "    Is_Active = 0, " &
                    "    Updated_At = CURRENT_TIMESTAMP " &
                    "WHERE Student_ID = $studentID " &
                    "  AND Is_Active = 1;"

                Command.Parameters.AddWithValue(
                    "$studentID",
                    studentID)

                Dim AffectedRowCount = Command.ExecuteNonQuery()

                ' One message covers both cases, because an affected count of 0 cannot tell a
                ' missing ID from an already inactive one.
                If AffectedRowCount <> 1 Then

                    Throw New InvalidOperationException(
                        "The student was not found or is already inactive.")

                End If

            End Using
        End Using

    End Sub

    '************************************************************************
    ' Function: StudentNumberExists
    '
    ' Purpose:
    '   Checks whether a student number is already used.
    '
    ' Parameters:
    '   StudentNumber:
    '       The student number to check.
    '
    '   ExcludedStudentID:
    '       Optional student ID to exclude from the check.
    '
    ' Returns:
    '   True when the student number exists.
    '************************************************************************
    Public Shared Function StudentNumberExists(
        ByVal studentNumber As String,
        Optional ByVal excludedStudentID As Integer? = Nothing) As Boolean

        Dim Exists As Boolean
        ' The value is normalized here too, so callers outside this class get the same trimming,
        ' and ' S-100 ' is looked up as 'S-100'.
        Dim NormalizedStudentNumber = NormalizeOptionalText(studentNumber)

        ' Nothing means no number was given. Absent numbers are never treated as duplicates, so
        ' any number of students may have no number.
        If NormalizedStudentNumber Is Nothing Then

            Return False

        End If

        Using Connection = OMRDatabaseManager.OpenConnection()
            Using Command = Connection.CreateCommand()

                ' The two queries differ only in the Student_ID exclusion, and both consider
                ' active rows only.
                If excludedStudentID.HasValue Then

                    Command.CommandText =
                        "SELECT EXISTS ( " &
                        "    SELECT 1 " &
                        "    FROM Students " &
                        "    WHERE Student_Number = $studentNumber " &
                        "      AND Student_ID <> $excludedStudentID " &
                        "      AND Is_Active = 1 " &
                        ");"

                    ' This parameter is added only in this branch, because only this query has the
                    ' $excludedStudentID placeholder.
                    Command.Parameters.AddWithValue(
                        "$excludedStudentID",
                        excludedStudentID.Value)

                Else

                    Command.CommandText =
                        "SELECT EXISTS ( " &
                        "    SELECT 1 " &
                        "    FROM Students " &
                        "    WHERE Student_Number = $studentNumber " &
                        "      AND Is_Active = 1 " &
                        ");"

                End If

                Command.Parameters.AddWithValue(
                    "$studentNumber",
                    NormalizedStudentNumber)

                ' SELECT EXISTS yields the integer 0 or 1, so comparing with 1 gives the Boolean
                ' result.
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

        ' If(value, String.Empty) turns Nothing into an empty string so Trim has a value to work
        ' on. Whitespace-only input trims to length 0 and is rejected.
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

        ' IsNullOrWhiteSpace covers Nothing, '' and all-whitespace input in one test, so every
        ' blank value collapses to Nothing rather than to an empty string.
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

        ' Only Nothing maps to DBNull.Value. The values passed in come from NormalizeOptionalText,
        ' which never returns an empty string.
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

        ' IsDBNull is checked first, so NULL columns become Nothing instead of being read with
        ' GetString.
        If reader.IsDBNull(ordinal) Then

            Return Nothing

        End If

        Return reader.GetString(ordinal)

    End Function

#End Region

End Class
