Imports System.Collections.Generic
Imports System.Globalization
Imports Microsoft.Data.Sqlite

''' <summary>
''' Shared data access for ExamSheetVersions. A version copies the page profile, size and layout of
''' its source template when it is created, so later template edits do not change it.
''' </summary>
Public NotInheritable Class ExamSheetVersionRepository
    ''' <summary>
    ''' These are the only spellings the insert and update paths write to Version_Status.
    ''' NormalizeVersionStatus maps input onto them, and MarkVersionArchived writes the 'Archived'
    ''' literal, so its SQL comparison relies on the exact casing kept here.
    ''' </summary>
    Private Shared ReadOnly AllowedVersionStatuses As String() = {
        "Draft",
        "Ready",
        "Printed",
        "Archived"
    }

    ''' <summary>
    ''' Every member is Shared, and the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns every version, archived ones included, with its subject, exam and template names.
    ''' </summary>
    Public Shared Function GetAllVersions() As List(Of ExamSheetVersionRecord)
        ' Stays empty, and is returned that way, when no rows survive the joins.
        Dim versions As New List(Of ExamSheetVersionRecord)()

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                ' The inner joins leave out any version whose exam or subject row is missing. The
                ' left join keeps versions whose source template is gone, and COALESCE gives them
                ' an empty template name. Rows sort by subject, then exam title, both ignoring
                ' case, then version number, with the ID as a final tie-break between equal
                ' numbers.
                command.CommandText =
                    "SELECT " &
                    "    v.Exam_Sheet_Version_ID, " &
                    "    v.Exam_Sheet_Version_UID, " &
                    "    v.Exam_ID, " &
                    "    s.Subject_Name, " &
                    "    e.Exam_Title, " &
                    "    v.Source_Template_ID, " &
                    "    COALESCE(t.Template_Name, ''), " &
                    "    v.Version_Number, " &
                    "    v.Version_Name, " &
                    "    v.Page_Profile_Snapshot, " &
                    "    v.Logical_Width_Mm_Snapshot, " &
                    "    v.Logical_Height_Mm_Snapshot, " &
                    "    v.Layout_Definition_Snapshot_JSON, " &
                    "    v.Version_Status, " &
                    "    v.Is_Current, " &
                    "    v.Is_Locked, " &
                    "    v.Created_At, " &
                    "    v.Locked_At " &
                    "FROM ExamSheetVersions AS v " &
                    "INNER JOIN Exams AS e ON e.Exam_ID = v.Exam_ID " &
                    "INNER JOIN Subjects AS s ON s.Subject_ID = e.Subject_ID " &
                    "LEFT JOIN AnswerSheetTemplates AS t ON t.Template_ID = v.Source_Template_ID " &
                    "ORDER BY " &
                    "    s.Subject_Name COLLATE NOCASE, " &
                    "    e.Exam_Title COLLATE NOCASE, " &
                    "    v.Version_Number, " &
                    "    v.Exam_Sheet_Version_ID;"

                Using reader As SqliteDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Ordinals follow the SELECT list, so adding or reordering a column means
                        ' changing both. A NULL template ID becomes 0, and a flag is true only
                        ' when stored as exactly 1. Only the version name and lock time may come
                        ' back as Nothing; every other column is read as non-null.
                        versions.Add(New ExamSheetVersionRecord() With {
                            .ExamSheetVersionID = reader.GetInt32(0),
                            .ExamSheetVersionUID = reader.GetString(1),
                            .ExamID = reader.GetInt32(2),
                            .SubjectName = reader.GetString(3),
                            .ExamTitle = reader.GetString(4),
                            .SourceTemplateID = If(reader.IsDBNull(5), 0, reader.GetInt32(5)),
                            .SourceTemplateName = reader.GetString(6),
                            .VersionNumber = reader.GetInt32(7),
                            .VersionName = GetNullableString(reader, 8),
                            .PageProfileSnapshot = reader.GetString(9),
                            .LogicalWidthMmSnapshot = reader.GetDouble(10),
                            .LogicalHeightMmSnapshot = reader.GetDouble(11),
                            .LayoutDefinitionSnapshotJson = reader.GetString(12),
                            .VersionStatus = reader.GetString(13),
                            .IsCurrent = reader.GetInt32(14) = 1,
                            .IsLocked = reader.GetInt32(15) = 1,
                            .CreatedAt = reader.GetString(16),
                            .LockedAt = GetNullableString(reader, 17)
                        })
                    End While
                End Using
            End Using
        End Using

        Return versions
    End Function

    Public Shared Function AddVersionFromTemplate(
        examID As Integer,
        sourceTemplateID As Integer,
        versionName As String,
        versionStatus As String,
        isCurrent As Boolean,
        isLocked As Boolean) As Integer

        ' The monitor is told of the operation first and then asked whether to block it. A block
        ' throws with the monitor's explanation before any argument check or database work
        ' happens.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "ExamSheetVersions.Add")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "ExamSheetVersions.Add") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' The license gate lives only in this public wrapper. Friend callers that go straight to
        ' InsertVersionFromTemplate skip it.
        Return InsertVersionFromTemplate(examID, sourceTemplateID, versionName, versionStatus, isCurrent, isLocked)
    End Function

    ''' <summary>
    ''' The version number is one above the highest number of the same exam. A new current version
    ''' takes the current flag from the exam's other versions in the same transaction.
    ''' </summary>
    Friend Shared Function InsertVersionFromTemplate(
        examID As Integer,
        sourceTemplateID As Integer,
        versionName As String,
        versionStatus As String,
        isCurrent As Boolean,
        isLocked As Boolean) As Integer

        ' Rejected before the template lookup and before any connection is opened.
        If examID <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(examID), "The exam ID is invalid.")
        End If

        ' Normalizing first lets the archived-and-current check see the canonical spelling, so "
        ' archived " with isCurrent True is refused just like "Archived".
        Dim normalizedStatus = NormalizeVersionStatus(versionStatus)
        ValidateCurrentFlag(normalizedStatus, isCurrent)

        ' Inactive templates are returned by GetTemplateByID, so they are refused here.
        Dim template As AnswerSheetTemplateRecord = AnswerSheetTemplateRepository.GetTemplateByID(sourceTemplateID)
        ' The template is read outside the transaction below. Its values become the version's
        ' snapshot columns.
        If template Is Nothing OrElse Not template.IsActive Then
            Throw New InvalidOperationException("The selected template was not found or is inactive.")
        End If

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            ' Every write below shares this transaction. If any step throws, the transaction is
            ' disposed without Commit and is rolled back, so a cleared current flag never survives
            ' a failed insert.
            Using transaction As SqliteTransaction = connection.BeginTransaction()
                Using command As SqliteCommand = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText =
                        "SELECT EXISTS (SELECT 1 FROM Exams WHERE Exam_ID = $examID AND Is_Active = 1);"
                    command.Parameters.AddWithValue("$examID", examID)
                    ' EXISTS yields 1 or 0, so a missing exam and an inactive one both end here
                    ' with the same message.
                    If Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) <> 1 Then
                        Throw New InvalidOperationException("The selected exam was not found or is inactive.")
                    End If
                End Using

                If isCurrent Then
                    ' The new row has no ID yet, so 0 is passed as the kept ID. Before the insert,
                    ' the flag is cleared on every existing row of the exam whose ID is not 0.
                    ClearCurrentFlag(connection, transaction, examID, 0)
                End If

                Dim newVersionID As Integer
                Using command As SqliteCommand = connection.CreateCommand()
                    command.Transaction = transaction
                    ' The version number is computed inside the same statement. An exam with
                    ' versions 1, 2 and 4 gets 5, and one with none gets 1; archived rows count,
                    ' because status is not filtered. Locked_At is stamped only when the version
                    ' starts locked, and RETURNING hands the new row's ID to ExecuteScalar.
                    command.CommandText =
                        "INSERT INTO ExamSheetVersions ( " &
                        "    Exam_Sheet_Version_UID, " &
                        "    Exam_ID, " &
                        "    Source_Template_ID, " &
                        "    Version_Number, " &
                        "    Version_Name, " &
                        "    Page_Profile_Snapshot, " &
                        "    Logical_Width_Mm_Snapshot, " &
                        "    Logical_Height_Mm_Snapshot, " &
                        "    Layout_Definition_Snapshot_JSON, " &
                        "    Version_Status, " &
                        "    Is_Current, " &
                        "    Is_Locked, " &
                        "    Created_At, " &
                        "    Locked_At " &
                        ") VALUES ( " &
                        "    $versionUID, " &
                        "    $examID, " &
                        "    $templateID, " &
                        "    (SELECT COALESCE(MAX(Version_Number), 0) + 1 FROM ExamSheetVersions WHERE Exam_ID = $examID), " &
                        "    $versionName, " &
                        "    $pageProfile, " &
                        "    $widthMm, " &
                        "    $heightMm, " &
                        "    $layoutJson, " &
                        "    $versionStatus, " &
                        "    $isCurrent, " &
                        "    $isLocked, " &
                        "    CURRENT_TIMESTAMP, " &
                        "    CASE WHEN $isLocked = 1 THEN CURRENT_TIMESTAMP ELSE NULL END " &
                        ") RETURNING Exam_Sheet_Version_ID;"
                    ' Each call gets a new GUID in the hyphenated "D" form.
                    command.Parameters.AddWithValue("$versionUID", Guid.NewGuid().ToString("D"))
                    command.Parameters.AddWithValue("$examID", examID)
                    command.Parameters.AddWithValue("$templateID", template.TemplateID)
                    ' A null, empty or blank name is stored as NULL; any other name is trimmed
                    ' first.
                    command.Parameters.AddWithValue("$versionName", ToDatabaseValue(NormalizeOptionalText(versionName)))
                    ' These four values come from the template record read above and are copied
                    ' into the version at this moment.
                    command.Parameters.AddWithValue("$pageProfile", template.PageProfile)
                    command.Parameters.AddWithValue("$widthMm", template.LogicalWidthMm)
                    command.Parameters.AddWithValue("$heightMm", template.LogicalHeightMm)
                    command.Parameters.AddWithValue("$layoutJson", template.LayoutDefinitionJson)
                    command.Parameters.AddWithValue("$versionStatus", normalizedStatus)
                    ' Booleans are stored as 1 or 0. This matches the "= 1" reads in
                    ' GetAllVersions and the CASE test in the SQL.
                    command.Parameters.AddWithValue("$isCurrent", If(isCurrent, 1, 0))
                    command.Parameters.AddWithValue("$isLocked", If(isLocked, 1, 0))

                    Dim insertedID = command.ExecuteScalar()
                    ' Guards the conversion below against RETURNING yielding no value.
                    If insertedID Is Nothing OrElse insertedID Is DBNull.Value Then
                        Throw New InvalidOperationException("The new version ID could not be retrieved.")
                    End If
                    newVersionID = Convert.ToInt32(insertedID, CultureInfo.InvariantCulture)
                End Using

                ' Committing only after the ID is in hand means the flag clear and the insert land
                ' together or not at all.
                transaction.Commit()
                Return newVersionID
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Changes only the name, status and flags. A locked version stays locked, and Locked_At keeps
    ''' the time it was first locked.
    ''' </summary>
    Public Shared Sub UpdateVersion(
        versionID As Integer,
        versionName As String,
        versionStatus As String,
        isCurrent As Boolean,
        isLocked As Boolean)

        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "ExamSheetVersions.Update")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
            "ExamSheetVersions.Update") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' These checks run after the license gate and before any connection is opened.
        ValidateVersionID(versionID)
        Dim normalizedStatus = NormalizeVersionStatus(versionStatus)
        ValidateCurrentFlag(normalizedStatus, isCurrent)

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using transaction As SqliteTransaction = connection.BeginTransaction()
                If isCurrent Then
                    ' With isCurrent set, ReadExamID first finds the version's exam and throws if
                    ' the version is missing. The other versions of that exam then lose the flag,
                    ' while this one is kept.
                    ClearCurrentFlag(connection, transaction, ReadExamID(connection, transaction, versionID), versionID)
                End If

                Using command As SqliteCommand = connection.CreateCommand()
                    command.Transaction = transaction
                    ' In SQLite every right-hand side of SET reads the row as it was before the
                    ' update, so the Locked_At test sees the old Is_Locked whatever the column
                    ' order. Example: stored 0 with $isLocked 1 stamps the time and locks. Stored
                    ' 1 with $isLocked 0 leaves both unchanged. Stored 0 with $isLocked 0 keeps
                    ' Locked_At as it was.
                    command.CommandText =
                        "UPDATE ExamSheetVersions " &
                        "SET " &
                        "    Version_Name = $versionName, " &
                        "    Version_Status = $versionStatus, " &
                        "    Is_Current = $isCurrent, " &
                        "    Locked_At = CASE WHEN Is_Locked = 0 AND $isLocked = 1 THEN CURRENT_TIMESTAMP ELSE Locked_At END, " &
                        "    Is_Locked = CASE WHEN Is_Locked = 1 THEN 1 ELSE $isLocked END " &
                        "WHERE Exam_Sheet_Version_ID = $versionID;"
                    command.Parameters.AddWithValue("$versionName", ToDatabaseValue(NormalizeOptionalText(versionName)))
                    command.Parameters.AddWithValue("$versionStatus", normalizedStatus)
                    command.Parameters.AddWithValue("$isCurrent", If(isCurrent, 1, 0))
                    command.Parameters.AddWithValue("$isLocked", If(isLocked, 1, 0))
                    command.Parameters.AddWithValue("$versionID", versionID)

                    ' Zero rows means the ID matched nothing. When isCurrent is False, this check
                    ' is what reports a missing version.
                    If command.ExecuteNonQuery() <> 1 Then
                        Throw New InvalidOperationException("The requested exam-sheet version was not found.")
                    End If
                End Using

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The row is kept; it becomes Archived and loses the current flag. Archiving twice throws.
    ''' </summary>
    Public Shared Sub ArchiveVersion(versionID As Integer)
        ' Archiving is reported to the license monitor as a delete-kind operation, although the
        ' row stays.
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "ExamSheetVersions.Archive")

        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            "ExamSheetVersions.Archive") Then

            Throw New InvalidOperationException(
                OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' Same split as adding: the license check sits here, and MarkVersionArchived itself has
        ' none.
        MarkVersionArchived(versionID)
    End Sub

    ''' <summary>
    ''' Runs as one UPDATE with no explicit transaction. It clears Is_Current on the archived row
    ''' only; other versions of the exam keep their flags.
    ''' </summary>
    Friend Shared Sub MarkVersionArchived(versionID As Integer)
        ValidateVersionID(versionID)

        Using connection As SqliteConnection = OMRDatabaseManager.OpenConnection()
            Using command As SqliteCommand = connection.CreateCommand()
                ' The status guard in WHERE means a version can be archived only once. Is_Locked
                ' and Locked_At are left untouched.
                command.CommandText =
                    "UPDATE ExamSheetVersions " &
                    "SET Version_Status = 'Archived', Is_Current = 0 " &
                    "WHERE Exam_Sheet_Version_ID = $versionID " &
                    "  AND Version_Status <> 'Archived';"
                command.Parameters.AddWithValue("$versionID", versionID)

                ' A missing ID and an already archived version both give zero rows, so the message
                ' cannot tell them apart.
                If command.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException("The version was not found or is already archived.")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes the caller's transaction so the read runs in the same unit of work as the writes that
    ''' follow.
    ''' </summary>
    Private Shared Function ReadExamID(connection As SqliteConnection,
                                       transaction As SqliteTransaction,
                                       versionID As Integer) As Integer
        Using command As SqliteCommand = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = "SELECT Exam_ID FROM ExamSheetVersions WHERE Exam_Sheet_Version_ID = $versionID;"
            command.Parameters.AddWithValue("$versionID", versionID)
            Dim examID = command.ExecuteScalar()
            If examID Is Nothing OrElse examID Is DBNull.Value Then
                Throw New InvalidOperationException("The requested exam-sheet version was not found.")
            End If
            Return Convert.ToInt32(examID, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Clears the flag on every version of the exam except keptVersionID, archived ones included.
    ''' The row count is ignored, so an exam with no other versions is not an error.
    ''' </summary>
    Private Shared Sub ClearCurrentFlag(connection As SqliteConnection,
                                        transaction As SqliteTransaction,
                                        examID As Integer,
                                        keptVersionID As Integer)
        Using command As SqliteCommand = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
                "UPDATE ExamSheetVersions SET Is_Current = 0 " &
                "WHERE Exam_ID = $examID AND Exam_Sheet_Version_ID <> $keptVersionID;"
            command.Parameters.AddWithValue("$examID", examID)
            command.Parameters.AddWithValue("$keptVersionID", keptVersionID)
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Zero and negative IDs are refused before the database is touched.
    ''' </summary>
    Private Shared Sub ValidateVersionID(versionID As Integer)
        If versionID <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(versionID), "The exam-sheet version ID is invalid.")
        End If
    End Sub

    ''' <summary>
    ''' The comparison is case-sensitive, so it expects a status that has already passed through
    ''' NormalizeVersionStatus.
    ''' </summary>
    Private Shared Sub ValidateCurrentFlag(versionStatus As String, isCurrent As Boolean)
        If isCurrent AndAlso versionStatus = "Archived" Then
            Throw New InvalidOperationException("An archived version cannot be the current version.")
        End If
    End Sub

    ''' <summary>
    ''' Matching ignores case; the stored value is the spelling in AllowedVersionStatuses.
    ''' </summary>
    Private Shared Function NormalizeVersionStatus(versionStatus As String) As String
        ' Nothing is treated as empty. After trimming, an empty value matches no entry and falls
        ' through to the exception.
        Dim normalizedValue = If(versionStatus, String.Empty).Trim()

        For Each allowedStatus In AllowedVersionStatuses
            ' Example: " ready " trims to "ready", matches "Ready" ignoring case, and "Ready" is
            ' what gets stored.
            If String.Equals(normalizedValue, allowedStatus, StringComparison.OrdinalIgnoreCase) Then
                Return allowedStatus
            End If
        Next

        Throw New ArgumentException("Version status must be Draft, Ready, Printed, or Archived.")
    End Function

    ''' <summary>
    ''' Returns Nothing for null, empty or whitespace-only input, and ToDatabaseValue then turns
    ''' that into SQL NULL.
    ''' </summary>
    Private Shared Function NormalizeOptionalText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Parameters get DBNull.Value rather than Nothing so the column is written as NULL.
    ''' </summary>
    Private Shared Function ToDatabaseValue(value As String) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If

        Return value
    End Function

    ''' <summary>
    ''' Used for the nullable Version_Name and Locked_At columns, so SQL NULL comes back as Nothing.
    ''' </summary>
    Private Shared Function GetNullableString(reader As SqliteDataReader, ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then
            Return Nothing
        End If

        Return reader.GetString(ordinal)
    End Function
End Class
