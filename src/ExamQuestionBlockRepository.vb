' Stores and reads the question blocks placed on an exam-sheet version, using SQLite through
' Microsoft.Data.Sqlite. Reads join each block to its version, exam and subject through one shared
' SELECT, and ReadBlockRecord maps that SELECT's columns by position. Public AddBlock, UpdateBlock
' and DeleteBlock first pass the operation monitor and throw its explanation if the operation is
' blocked. Each write then validates its arguments without touching the database, and opens one
' transaction. Inside it, the version's lock, archive status, page size, block order and question
' range are checked before the write. Any failure rolls the transaction back and rethrows the
' original exception.
Imports Microsoft.Data.Sqlite
Imports System.Text.Json

''' <summary>
''' Has only shared members and a private constructor, so it is used without an instance and cannot
''' be derived from.
''' </summary>
Public NotInheritable Class ExamQuestionBlockRepository

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns every block in every version, read with the shared joined SELECT. They are grouped
    ''' by exam title ignoring case, then newest version number first, then block order.
    ''' Question_Block_ID breaks ties so the sequence stays stable.
    ''' </summary>
    Public Shared Function GetAllBlocks() As List(Of ExamQuestionBlockRecord)

        Dim blocks = New List(Of ExamQuestionBlockRecord)()

        Using connection = OMRDatabaseManager.OpenConnection()
            Using command = connection.CreateCommand()
                ' BuildBlockSelectSql ends with a space, so the ORDER BY clause can be appended
                ' directly without running into the last join.
                command.CommandText =
                    BuildBlockSelectSql() &
                    "ORDER BY     e.Exam_Title COLLATE NOCASE,     v.Version_Number DESC,     b.Block_Order ASC,     b.Question_Block_ID ASC;"

                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Each row is mapped by column position. This relies on the SELECT's
                        ' column order, not on column names.
                        blocks.Add(ReadBlockRecord(reader))
                    End While
                End Using
            End Using
        End Using

        Return blocks
    End Function

    ''' <summary>
    ''' Returns the blocks of one version in block order, with an empty list when the version has no
    ''' blocks. The ID is checked before any connection is opened.
    ''' </summary>
    Public Shared Function GetBlocksForVersion(
    examSheetVersionID As Integer
) As List(Of ExamQuestionBlockRecord)

        ValidatePositiveID(
        examSheetVersionID,
        NameOf(examSheetVersionID),
        "The exam-sheet version ID is invalid."
    )

        Dim blocks = New List(Of ExamQuestionBlockRecord)()

        Using connection = OMRDatabaseManager.OpenConnection()
            Using command = connection.CreateCommand()
                ' The version ID is bound as a parameter rather than joined into the SQL text.
                command.CommandText =
                    BuildBlockSelectSql() &
                    "WHERE b.Exam_Sheet_Version_ID =       $examSheetVersionID ORDER BY     b.Block_Order ASC,     b.Question_Block_ID ASC;"

                command.Parameters.AddWithValue(
                "$examSheetVersionID",
                examSheetVersionID
            )

                Using reader = command.ExecuteReader()
                    While reader.Read()
                        blocks.Add(ReadBlockRecord(reader))
                    End While
                End Using
            End Using
        End Using

        Return blocks
    End Function

    ''' <summary>
    ''' Returns the block with the given ID, or Nothing when no joined row matches. Because the
    ''' joins are inner joins, a block whose version, exam or subject row is missing also yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetBlockByID(
    questionBlockID As Integer
) As ExamQuestionBlockRecord

        ValidatePositiveID(
        questionBlockID,
        NameOf(questionBlockID),
        "The question-block ID is invalid."
    )

        Using connection = OMRDatabaseManager.OpenConnection()
            Using command = connection.CreateCommand()
                command.CommandText =
                    BuildBlockSelectSql() &
                    "WHERE b.Question_Block_ID = $questionBlockID LIMIT 1;"

                command.Parameters.AddWithValue(
                "$questionBlockID",
                questionBlockID
            )

                Using reader = command.ExecuteReader()
                    ' No row means no match, so the method returns Nothing instead of throwing.
                    If Not reader.Read() Then
                        Return Nothing
                    End If

                    Return ReadBlockRecord(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Suggests the order for the next block in a version as one more than the highest stored
    ''' order. Gaps are not filled: orders 1, 2 and 5 give 6.
    ''' </summary>
    Public Shared Function GetNextBlockOrder(
    examSheetVersionID As Integer
) As Integer

        ValidatePositiveID(
        examSheetVersionID,
        NameOf(examSheetVersionID),
        "The exam-sheet version ID is invalid."
    )

        Using connection = OMRDatabaseManager.OpenConnection()
            Using command = connection.CreateCommand()
                ' For a version with no blocks, MAX gives NULL and COALESCE turns it into 0, so
                ' the first suggested order is 1.
                command.CommandText =
                "SELECT     COALESCE(MAX(Block_Order), 0) + 1 FROM ExamQuestionBlocks WHERE Exam_Sheet_Version_ID =       $examSheetVersionID;"

                command.Parameters.AddWithValue(
                "$examSheetVersionID",
                examSheetVersionID
            )

                Dim result = command.ExecuteScalar()

                If result Is Nothing OrElse
               result Is DBNull.Value Then

                    Return 1
                End If

                ' SQLite returns integer results as Int64, so Convert.ToInt32 narrows the value to
                ' the Integer return type.
                Return Convert.ToInt32(result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared SELECT and join clause for every block read. The column order here must match the
    ''' ordinals in ReadBlockRecord: ID 0 through Updated_At 20. Adding, removing or reordering a
    ''' column means updating both places.
    ''' </summary>
    Private Shared Function BuildBlockSelectSql() As String
        Return "SELECT     b.Question_Block_ID,     b.Question_Block_UID,     b.Exam_Sheet_Version_ID,     s.Subject_Name,     e.Exam_Title,     v.Version_Number,     v.Version_Name,     b.Block_Order,     b.Block_Title,     b.Question_Type,     b.Start_Question_Number,     b.Question_Count,     b.Option_Count,     b.Items_Per_Column,     b.Position_X_Mm,     b.Position_Y_Mm,     b.Width_Mm,     b.Height_Mm,     b.Block_Definition_JSON,     b.Created_At,     b.Updated_At FROM ExamQuestionBlocks AS b INNER JOIN ExamSheetVersions AS v     ON v.Exam_Sheet_Version_ID =        b.Exam_Sheet_Version_ID INNER JOIN Exams AS e     ON e.Exam_ID = v.Exam_ID INNER JOIN Subjects AS s     ON s.Subject_ID = e.Subject_ID "
    End Function

    ''' <summary>
    ''' Public entry for creating a block. It reports the operation to the monitor and refuses it
    ''' when TryBlockOperation returns True. Otherwise InsertBlock does the validation and insert
    ''' and returns the new Question_Block_ID.
    ''' </summary>
    Public Shared Function AddBlock(
        examSheetVersionID As Integer,
        blockOrder As Integer,
        blockTitle As String,
        questionType As String,
        startQuestionNumber As Integer,
        questionCount As Integer,
        optionCount As Integer,
        itemsPerColumn As Integer,
        positionXmm As Double,
        positionYmm As Double,
        widthMm As Double,
        heightMm As Double,
        blockDefinitionJson As String
    ) As Integer

        ' Observe is always called before the blocking test, so the attempt is reported even when
        ' it is then refused.
        OMRLicenseOperationMonitor.Observe(
        OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
        "ExamQuestionBlocks.Add"
    )

        If OMRLicenseOperationMonitor.TryBlockOperation(
        OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
        "ExamQuestionBlocks.Add"
    ) Then

            ' A refused operation surfaces as InvalidOperationException carrying the monitor's
            ' explanation text, before any argument is validated.
            Throw New InvalidOperationException(
            OMRLicenseOperationMonitor.BlockExplanation
        )
        End If

        Return InsertBlock(examSheetVersionID, blockOrder, blockTitle, questionType, startQuestionNumber, questionCount, optionCount, itemsPerColumn, positionXmm, positionYmm, widthMm, heightMm, blockDefinitionJson)
    End Function

    ''' <summary>
    ''' AddBlock's checks and insert after its licence check.
    ''' </summary>
    Friend Shared Function InsertBlock(examSheetVersionID As Integer, blockOrder As Integer, blockTitle As String, questionType As String, startQuestionNumber As Integer, questionCount As Integer, optionCount As Integer, itemsPerColumn As Integer, positionXmm As Double, positionYmm As Double, widthMm As Double, heightMm As Double, blockDefinitionJson As String) As Integer

        ' Argument checks run before a connection is opened, so bad input fails without touching
        ' the database.
        ValidatePositiveID(
        examSheetVersionID,
        NameOf(examSheetVersionID),
        "The exam-sheet version ID is invalid."
    )

        ' ValidateBlockValues checks ranges and the question type but does not check page bounds.
        ' Page bounds depend on the version row, which is only read inside the transaction.
        ValidateBlockValues(
        blockOrder,
        questionType,
        startQuestionNumber,
        questionCount,
        optionCount,
        itemsPerColumn,
        positionXmm,
        positionYmm,
        widthMm,
        heightMm
    )

        Dim normalizedBlockTitle =
        NormalizeOptionalText(blockTitle)

        ' Converts any casing of an accepted type to its canonical spelling: " truefalse " becomes
        ' "TrueFalse".
        Dim normalizedQuestionType =
        NormalizeQuestionType(questionType)

        ' Blank or missing JSON becomes "{}", and any text that does not parse throws
        ' ArgumentException.
        Dim normalizedJson =
        NormalizeAndValidateJson(
            blockDefinitionJson
        )

        Using connection = OMRDatabaseManager.OpenConnection()
            ' The checks below and the INSERT share one transaction, so the order and range checks
            ' see the same data the insert is written into.
            Using transaction = connection.BeginTransaction()
                Try
                    ' Throws if the version row does not exist, which stops the insert before any
                    ' uniqueness check runs.
                    Dim versionContext =
                    GetVersionContext(
                        connection,
                        transaction,
                        examSheetVersionID
                    )

                    EnsureVersionCanBeModified(
                        versionContext
                    )

                    EnsureBlockFitsInsidePage(
                        versionContext,
                        positionXmm,
                        positionYmm,
                        widthMm,
                        heightMm
                    )

                    ' Passing 0 as the excluded ID means no row of its own is skipped, because a
                    ' new block has none yet.
                    EnsureBlockOrderIsAvailable(
                        connection,
                        transaction,
                        examSheetVersionID,
                        blockOrder,
                        0
                    )

                    ' The question range must not overlap any other block of the same version. For
                    ' example, start 11 with count 10 covers questions 11 to 20.
                    EnsureQuestionRangeIsAvailable(
                        connection,
                        transaction,
                        examSheetVersionID,
                        startQuestionNumber,
                        questionCount,
                        0
                    )

                    Using command = connection.CreateCommand()
                        ' Each command must be enrolled in the transaction explicitly, or it would
                        ' not run as part of it.
                        command.Transaction = transaction
                        ' RETURNING hands back the generated Question_Block_ID, so ExecuteScalar
                        ' gets the new ID without a second query. Both timestamps come from
                        ' SQLite's CURRENT_TIMESTAMP.
                        command.CommandText =
                        "INSERT INTO ExamQuestionBlocks (     Question_Block_UID,     Exam_Sheet_Version_ID,     Block_Order,     Block_Title,     Question_Type,     Start_Question_Number,     Question_Count,     Option_Count,     Items_Per_Column,     Position_X_Mm,     Position_Y_Mm,     Width_Mm,     Height_Mm,     Block_Definition_JSON,     Created_At,     Updated_At ) VALUES (     $questionBlockUID,     $examSheetVersionID,     $blockOrder,     $blockTitle,     $questionType,     $startQuestionNumber,     $questionCount,     $optionCount,     $itemsPerColumn,     $positionXmm,     $positionYmm,     $widthMm,     $heightMm,     $blockDefinitionJson,     CURRENT_TIMESTAMP,     CURRENT_TIMESTAMP ) RETURNING Question_Block_ID;"

                        ' Each block gets a fresh GUID in hyphenated "D" form, 36 characters, as
                        ' its UID, separate from the numeric ID.
                        command.Parameters.AddWithValue(
                        "$questionBlockUID",
                        Guid.NewGuid().ToString("D")
                    )

                        command.Parameters.AddWithValue(
                        "$examSheetVersionID",
                        examSheetVersionID
                    )

                        command.Parameters.AddWithValue(
                        "$blockOrder",
                        blockOrder
                    )

                        ' A blank title was normalised to Nothing, and ToDatabaseValue turns that
                        ' into DBNull.Value, so the column is stored as NULL.
                        command.Parameters.AddWithValue(
                        "$blockTitle",
                        ToDatabaseValue(
                            normalizedBlockTitle
                        )
                    )

                        command.Parameters.AddWithValue(
                        "$questionType",
                        normalizedQuestionType
                    )

                        command.Parameters.AddWithValue(
                        "$startQuestionNumber",
                        startQuestionNumber
                    )

                        command.Parameters.AddWithValue(
                        "$questionCount",
                        questionCount
                    )

                        command.Parameters.AddWithValue(
                        "$optionCount",
                        optionCount
                    )

                        command.Parameters.AddWithValue(
                        "$itemsPerColumn",
                        itemsPerColumn
                    )

                        command.Parameters.AddWithValue(
                        "$positionXmm",
                        positionXmm
                    )

                        command.Parameters.AddWithValue(
                        "$positionYmm",
                        positionYmm
                    )

                        command.Parameters.AddWithValue(
                        "$widthMm",
                        widthMm
                    )

                        command.Parameters.AddWithValue(
                        "$heightMm",
                        heightMm
                    )

                        command.Parameters.AddWithValue(
                        "$blockDefinitionJson",
                        normalizedJson
                    )

                        Dim result = command.ExecuteScalar()

                        ' An empty RETURNING result is treated as a failure. Throwing here sends
                        ' control to the Catch, which rolls the insert back.
                        If result Is Nothing OrElse
                       result Is DBNull.Value Then

                            Throw New InvalidOperationException(
                            "The new question-block ID could not be retrieved."
                        )
                        End If

                        Dim newQuestionBlockID =
                        Convert.ToInt32(result)

                        ' Commit happens only after the new ID is read successfully.
                        transaction.Commit()

                        Return newQuestionBlockID
                    End Using
                Catch
                    ' Rollback is wrapped in its own Try so that a rollback failure cannot replace
                    ' the exception that caused it.
                    Try
                        transaction.Rollback()
                    Catch
                    End Try

                    ' A bare Throw rethrows the original exception with its stack trace intact.
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replaces every editable field of an existing block. The block's version is taken from its
    ''' stored row and the UPDATE never sets Exam_Sheet_Version_ID, so a block cannot be moved to
    ''' another version here.
    ''' </summary>
    Public Shared Sub UpdateBlock(
        questionBlockID As Integer,
        blockOrder As Integer,
        blockTitle As String,
        questionType As String,
        startQuestionNumber As Integer,
        questionCount As Integer,
        optionCount As Integer,
        itemsPerColumn As Integer,
        positionXmm As Double,
        positionYmm As Double,
        widthMm As Double,
        heightMm As Double,
        blockDefinitionJson As String
    )

        ' Same monitor pattern as AddBlock, but with the ModifyExisting kind and the update
        ' operation name.
        OMRLicenseOperationMonitor.Observe(
        OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
        "ExamQuestionBlocks.Update"
    )

        If OMRLicenseOperationMonitor.TryBlockOperation(
        OMRLicenseReadOnlyPolicy.OperationKind.ModifyExisting,
        "ExamQuestionBlocks.Update"
    ) Then

            Throw New InvalidOperationException(
            OMRLicenseOperationMonitor.BlockExplanation
        )
        End If

        ValidatePositiveID(
        questionBlockID,
        NameOf(questionBlockID),
        "The question-block ID is invalid."
    )

        ValidateBlockValues(
        blockOrder,
        questionType,
        startQuestionNumber,
        questionCount,
        optionCount,
        itemsPerColumn,
        positionXmm,
        positionYmm,
        widthMm,
        heightMm
    )

        Dim normalizedBlockTitle =
        NormalizeOptionalText(blockTitle)

        Dim normalizedQuestionType =
        NormalizeQuestionType(questionType)

        Dim normalizedJson =
        NormalizeAndValidateJson(
            blockDefinitionJson
        )

        Using connection = OMRDatabaseManager.OpenConnection()
            Using transaction = connection.BeginTransaction()
                Try
                    ' Throws "not found" if the block ID has no row, before any version lookup is
                    ' made.
                    Dim examSheetVersionID =
                    GetVersionIDForBlock(
                        connection,
                        transaction,
                        questionBlockID
                    )

                    Dim versionContext =
                    GetVersionContext(
                        connection,
                        transaction,
                        examSheetVersionID
                    )

                    ' The lock and archive state are checked on the block's current version, so a
                    ' locked version's blocks cannot be edited.
                    EnsureVersionCanBeModified(
                        versionContext
                    )

                    EnsureBlockFitsInsidePage(
                        versionContext,
                        positionXmm,
                        positionYmm,
                        widthMm,
                        heightMm
                    )

                    ' The block's own ID is excluded, so keeping its current order does not
                    ' collide with itself.
                    EnsureBlockOrderIsAvailable(
                        connection,
                        transaction,
                        examSheetVersionID,
                        blockOrder,
                        questionBlockID
                    )

                    ' Excluding its own ID lets a block keep or shift its range. Changing 11–20 to
                    ' 15–24 only conflicts with other blocks.
                    EnsureQuestionRangeIsAvailable(
                        connection,
                        transaction,
                        examSheetVersionID,
                        startQuestionNumber,
                        questionCount,
                        questionBlockID
                    )

                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        ' Created_At is left untouched and only Updated_At is refreshed.
                        command.CommandText =
                        "UPDATE ExamQuestionBlocks SET     Block_Order = $blockOrder,     Block_Title = $blockTitle,     Question_Type = $questionType,     Start_Question_Number =         $startQuestionNumber,     Question_Count = $questionCount,     Option_Count = $optionCount,     Items_Per_Column = $itemsPerColumn,     Position_X_Mm = $positionXmm,     Position_Y_Mm = $positionYmm,     Width_Mm = $widthMm,     Height_Mm = $heightMm,     Block_Definition_JSON =         $blockDefinitionJson,     Updated_At = CURRENT_TIMESTAMP WHERE Question_Block_ID =       $questionBlockID;"

                        command.Parameters.AddWithValue(
                        "$blockOrder",
                        blockOrder
                    )

                        command.Parameters.AddWithValue(
                        "$blockTitle",
                        ToDatabaseValue(
                            normalizedBlockTitle
                        )
                    )

                        command.Parameters.AddWithValue(
                        "$questionType",
                        normalizedQuestionType
                    )

                        command.Parameters.AddWithValue(
                        "$startQuestionNumber",
                        startQuestionNumber
                    )

                        command.Parameters.AddWithValue(
                        "$questionCount",
                        questionCount
                    )

                        command.Parameters.AddWithValue(
                        "$optionCount",
                        optionCount
                    )

                        command.Parameters.AddWithValue(
                        "$itemsPerColumn",
                        itemsPerColumn
                    )

                        command.Parameters.AddWithValue(
                        "$positionXmm",
                        positionXmm
                    )

                        command.Parameters.AddWithValue(
                        "$positionYmm",
                        positionYmm
                    )

                        command.Parameters.AddWithValue(
                        "$widthMm",
                        widthMm
                    )

                        command.Parameters.AddWithValue(
                        "$heightMm",
                        heightMm
                    )

                        command.Parameters.AddWithValue(
                        "$blockDefinitionJson",
                        normalizedJson
                    )

                        command.Parameters.AddWithValue(
                        "$questionBlockID",
                        questionBlockID
                    )

                        Dim changedRows =
                        command.ExecuteNonQuery()

                        ' Any row count other than one throws, and the Catch rolls the update
                        ' back.
                        If changedRows <> 1 Then
                            Throw New InvalidOperationException(
                            "The requested question block was not found."
                        )
                        End If
                    End Using

                    transaction.Commit()
                Catch
                    Try
                        transaction.Rollback()
                    Catch
                    End Try

                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Removes one block after the monitor and version-state checks. Page bounds, order and range
    ''' are not checked, because deleting cannot create a conflict.
    ''' </summary>
    Public Shared Sub DeleteBlock(
    questionBlockID As Integer
)

        ' Uses the DeleteExisting kind with the delete operation name, and is refused the same way
        ' as add and update.
        OMRLicenseOperationMonitor.Observe(
        OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
        "ExamQuestionBlocks.Delete"
    )

        If OMRLicenseOperationMonitor.TryBlockOperation(
        OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
        "ExamQuestionBlocks.Delete"
    ) Then

            Throw New InvalidOperationException(
            OMRLicenseOperationMonitor.BlockExplanation
        )
        End If

        ValidatePositiveID(
        questionBlockID,
        NameOf(questionBlockID),
        "The question-block ID is invalid."
    )

        Using connection = OMRDatabaseManager.OpenConnection()
            Using transaction = connection.BeginTransaction()
                Try
                    ' The block's version must be looked up first, because only the version row
                    ' holds the lock and archive state.
                    Dim examSheetVersionID =
                    GetVersionIDForBlock(
                        connection,
                        transaction,
                        questionBlockID
                    )

                    Dim versionContext =
                    GetVersionContext(
                        connection,
                        transaction,
                        examSheetVersionID
                    )

                    ' Blocks of locked or "Archived" versions cannot be deleted.
                    EnsureVersionCanBeModified(
                        versionContext
                    )

                    Using command = connection.CreateCommand()
                        command.Transaction = transaction
                        command.CommandText =
                        "DELETE FROM ExamQuestionBlocks WHERE Question_Block_ID =       $questionBlockID;"

                        command.Parameters.AddWithValue(
                        "$questionBlockID",
                        questionBlockID
                    )

                        Dim changedRows =
                        command.ExecuteNonQuery()

                        ' A count other than one throws and rolls back, so a block removed
                        ' concurrently is reported as not found.
                        If changedRows <> 1 Then
                            Throw New InvalidOperationException(
                            "The requested question block was not found."
                        )
                        End If
                    End Using

                    transaction.Commit()
                Catch
                    Try
                        transaction.Rollback()
                    Catch
                    End Try

                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the version state that the write checks rely on: page size snapshots, status and lock
    ''' flag. It runs on the caller's transaction. A missing version throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Shared Function GetVersionContext(
        connection As SqliteConnection,
        transaction As SqliteTransaction,
        examSheetVersionID As Integer
    ) As VersionContextData

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
            "SELECT     Exam_Sheet_Version_ID,     Logical_Width_Mm_Snapshot,     Logical_Height_Mm_Snapshot,     Version_Status,     Is_Locked FROM ExamSheetVersions WHERE Exam_Sheet_Version_ID =       $examSheetVersionID LIMIT 1;"

            command.Parameters.AddWithValue(
            "$examSheetVersionID",
            examSheetVersionID
        )

            Using reader = command.ExecuteReader()
                If Not reader.Read() Then
                    Throw New InvalidOperationException(
                    "The selected exam-sheet version was not found."
                )
                End If

                ' Is_Locked is true only when the stored integer is exactly 1; 0 or any other
                ' value means unlocked.
                Return New VersionContextData() With {
                .ExamSheetVersionID = reader.GetInt32(0),
                .LogicalWidthMm = reader.GetDouble(1),
                .LogicalHeightMm = reader.GetDouble(2),
                .VersionStatus = reader.GetString(3),
                .IsLocked = (reader.GetInt32(4) = 1)
            }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Resolves the version that owns a block, within the caller's transaction. A missing block
    ''' throws InvalidOperationException with the same "not found" text the write methods use.
    ''' </summary>
    Private Shared Function GetVersionIDForBlock(
        connection As SqliteConnection,
        transaction As SqliteTransaction,
        questionBlockID As Integer
    ) As Integer

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText =
            "SELECT Exam_Sheet_Version_ID FROM ExamQuestionBlocks WHERE Question_Block_ID = $questionBlockID LIMIT 1;"

            command.Parameters.AddWithValue(
            "$questionBlockID",
            questionBlockID
        )

            Dim result = command.ExecuteScalar()

            ' A missing block gives Nothing from ExecuteScalar, and a NULL version column gives
            ' DBNull. Both are reported as not found.
            If result Is Nothing OrElse
           result Is DBNull.Value Then

                Throw New InvalidOperationException(
                "The requested question block was not found."
            )
            End If

            Return Convert.ToInt32(result)
        End Using
    End Function

    ''' <summary>
    ''' Refuses changes to a locked version or one whose status is "Archived". The status match is
    ''' ordinal and case-sensitive, so only that exact spelling blocks.
    ''' </summary>
    Private Shared Sub EnsureVersionCanBeModified(
    versionContext As VersionContextData
)

        ' The lock is tested first, so a version that is both locked and archived reports the
        ' lock.
        If versionContext.IsLocked Then
            Throw New InvalidOperationException(
            "Question blocks cannot be changed because the exam-sheet version is locked."
        )
        End If

        If String.Equals(
        versionContext.VersionStatus,
        "Archived",
        StringComparison.Ordinal
    ) Then

            Throw New InvalidOperationException(
            "Question blocks cannot be changed because the exam-sheet version is archived."
        )
        End If
    End Sub

    ''' <summary>
    ''' Checks that the block's right and bottom edges stay within the version's logical page size.
    ''' The origin is at zero and edges may touch the limit: X 10 + width 190 on a 200 mm page gives
    ''' 200 and passes, while width 195 gives 205 and throws.
    ''' </summary>
    Private Shared Sub EnsureBlockFitsInsidePage(
        versionContext As VersionContextData,
        positionXmm As Double,
        positionYmm As Double,
        widthMm As Double,
        heightMm As Double
    )

        ' Negative positions and non-positive sizes were already rejected by ValidateBlockValues,
        ' so only the far edges need testing.
        Dim rightEdge = positionXmm + widthMm
        Dim bottomEdge = positionYmm + heightMm

        If rightEdge > versionContext.LogicalWidthMm Then
            Throw New ArgumentException(
            "The question block exceeds the logical page width."
        )
        End If

        If bottomEdge > versionContext.LogicalHeightMm Then
            Throw New ArgumentException(
            "The question block exceeds the logical page height."
        )
        End If
    End Sub

    ''' <summary>
    ''' Throws if another block in the same version already uses the given order. The excluded ID
    ''' lets an updated block skip its own row.
    ''' </summary>
    Private Shared Sub EnsureBlockOrderIsAvailable(
        connection As SqliteConnection,
        transaction As SqliteTransaction,
        examSheetVersionID As Integer,
        blockOrder As Integer,
        excludedQuestionBlockID As Integer
    )

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' EXISTS returns 0 or 1, so the result can be compared with 1 directly.
            command.CommandText =
            "SELECT EXISTS (     SELECT 1     FROM ExamQuestionBlocks     WHERE Exam_Sheet_Version_ID =           $examSheetVersionID       AND Block_Order = $blockOrder       AND Question_Block_ID <>           $excludedQuestionBlockID );"

            command.Parameters.AddWithValue(
            "$examSheetVersionID",
            examSheetVersionID
        )

            command.Parameters.AddWithValue(
            "$blockOrder",
            blockOrder
        )

            command.Parameters.AddWithValue(
            "$excludedQuestionBlockID",
            excludedQuestionBlockID
        )

            Dim result = command.ExecuteScalar()

            ' SQLite returns the EXISTS value as Int64, and Convert.ToInt32 turns it into a plain
            ' comparable integer.
            If Convert.ToInt32(result) = 1 Then
                Throw New InvalidOperationException(
                "The selected block order is already used in this exam-sheet version."
            )
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Throws if the inclusive range start..start+count−1 shares any question number with another
    ''' block of the version.
    ''' </summary>
    Private Shared Sub EnsureQuestionRangeIsAvailable(
        connection As SqliteConnection,
        transaction As SqliteTransaction,
        examSheetVersionID As Integer,
        startQuestionNumber As Integer,
        questionCount As Integer,
        excludedQuestionBlockID As Integer
    )

        ' Widening to Long keeps the end number from overflowing Integer for large inputs, such as
        ' start 2,000,000,000 with count 500,000,000.
        Dim endQuestionNumber =
        CLng(startQuestionNumber) +
        CLng(questionCount) - 1L

        Using command = connection.CreateCommand()
            command.Transaction = transaction
            ' Two inclusive ranges overlap when each starts no later than the other ends. New
            ' 11–20 against stored 15–24: 15 ≤ 20 and 24 ≥ 11, so they overlap. Against 21–30: 21
            ' ≤ 20 fails, so there is no conflict.
            command.CommandText =
            "SELECT EXISTS (     SELECT 1     FROM ExamQuestionBlocks     WHERE Exam_Sheet_Version_ID =           $examSheetVersionID       AND Question_Block_ID <>           $excludedQuestionBlockID       AND Start_Question_Number <=           $endQuestionNumber       AND       (           Start_Question_Number +           Question_Count - 1       ) >= $startQuestionNumber );"

            command.Parameters.AddWithValue(
            "$examSheetVersionID",
            examSheetVersionID
        )

            command.Parameters.AddWithValue(
            "$excludedQuestionBlockID",
            excludedQuestionBlockID
        )

            command.Parameters.AddWithValue(
            "$startQuestionNumber",
            startQuestionNumber
        )

            command.Parameters.AddWithValue(
            "$endQuestionNumber",
            endQuestionNumber
        )

            Dim result = command.ExecuteScalar()

            If Convert.ToInt32(result) = 1 Then
                Throw New InvalidOperationException(
                "The selected question-number range overlaps another question block."
            )
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds a record from one row of BuildBlockSelectSql by ordinal. Only the version name and
    ''' block title are read as nullable. Every other column read here must be non-NULL, or
    ''' GetString, GetInt32 or GetDouble will throw.
    ''' </summary>
    Private Shared Function ReadBlockRecord(
        reader As SqliteDataReader
    ) As ExamQuestionBlockRecord

        ' Created_At and Updated_At are kept as the text SQLite stores for CURRENT_TIMESTAMP, not
        ' parsed into dates.
        Return New ExamQuestionBlockRecord() With {
            .QuestionBlockID =
                reader.GetInt32(0),
            .QuestionBlockUID =
                reader.GetString(1),
            .ExamSheetVersionID =
                reader.GetInt32(2),
            .SubjectName =
                reader.GetString(3),
            .ExamTitle =
                reader.GetString(4),
            .VersionNumber =
                reader.GetInt32(5),
            .VersionName =
                GetNullableString(
                    reader,
                    6
                ),
            .BlockOrder =
                reader.GetInt32(7),
            .BlockTitle =
                GetNullableString(
                    reader,
                    8
                ),
            .QuestionType =
                reader.GetString(9),
            .StartQuestionNumber =
                reader.GetInt32(10),
            .QuestionCount =
                reader.GetInt32(11),
            .OptionCount =
                reader.GetInt32(12),
            .ItemsPerColumn =
                reader.GetInt32(13),
            .PositionXmm =
                reader.GetDouble(14),
            .PositionYmm =
                reader.GetDouble(15),
            .WidthMm =
                reader.GetDouble(16),
            .HeightMm =
                reader.GetDouble(17),
            .BlockDefinitionJson =
                reader.GetString(18),
            .CreatedAt =
                reader.GetString(19),
            .UpdatedAt =
                reader.GetString(20)
        }
    End Function

    ''' <summary>
    ''' Range checks shared by insert and update, run before any database work. Page bounds and
    ''' uniqueness are checked later, inside the transaction.
    ''' </summary>
    Private Shared Sub ValidateBlockValues(
        blockOrder As Integer,
        questionType As String,
        startQuestionNumber As Integer,
        questionCount As Integer,
        optionCount As Integer,
        itemsPerColumn As Integer,
        positionXmm As Double,
        positionYmm As Double,
        widthMm As Double,
        heightMm As Double
    )

        If blockOrder < 1 Then
            Throw New ArgumentOutOfRangeException(
            NameOf(blockOrder),
            "Block order must be greater than or equal to one."
        )
        End If

        ' Called only for its exception. The canonical value is fetched again by the callers.
        NormalizeQuestionType(
        questionType
    )

        If startQuestionNumber < 1 Then
            Throw New ArgumentOutOfRangeException(
            NameOf(startQuestionNumber),
            "Start question number must be greater than or equal to one."
        )
        End If

        If questionCount < 1 Then
            Throw New ArgumentOutOfRangeException(
            NameOf(questionCount),
            "Question count must be greater than or equal to one."
        )
        End If

        ' Inclusive range: 2 and 10 are accepted, while 1 and 11 throw.
        If optionCount < 2 OrElse
       optionCount > 10 Then

            Throw New ArgumentOutOfRangeException(
            NameOf(optionCount),
            "Option count must be between 2 and 10."
        )
        End If

        If itemsPerColumn < 1 Then
            Throw New ArgumentOutOfRangeException(
            NameOf(itemsPerColumn),
            "Items per column must be greater than or equal to one."
        )
        End If

        ' A position of zero is allowed, so a block may sit on the page's top or left edge.
        ValidateFiniteNonnegativeNumber(
        positionXmm,
        NameOf(positionXmm),
        "Horizontal position"
    )

        ValidateFiniteNonnegativeNumber(
        positionYmm,
        NameOf(positionYmm),
        "Vertical position"
    )

        ' Width and height must be strictly positive, so a zero-size block is rejected.
        ValidateFinitePositiveNumber(
        widthMm,
        NameOf(widthMm),
        "Block width"
    )

        ValidateFinitePositiveNumber(
        heightMm,
        NameOf(heightMm),
        "Block height"
    )
    End Sub

    ''' <summary>
    ''' Maps the input, trimmed and compared ignoring case, to one of four canonical type names.
    ''' Nothing or blank input falls through to the exception.
    ''' </summary>
    Private Shared Function NormalizeQuestionType(
        questionType As String
    ) As String

        ' A Nothing input is treated as empty, so it reaches the exception instead of failing on
        ' Trim.
        Dim normalized =
        If(questionType, String.Empty).Trim()

        If String.Equals(
        normalized,
        "TrueFalse",
        StringComparison.OrdinalIgnoreCase
    ) Then

            Return "TrueFalse"
        End If

        If String.Equals(
        normalized,
        "MultipleChoice",
        StringComparison.OrdinalIgnoreCase
    ) Then

            Return "MultipleChoice"
        End If

        If String.Equals(
        normalized,
        "WordBank",
        StringComparison.OrdinalIgnoreCase
    ) Then

            Return "WordBank"
        End If

        If String.Equals(
        normalized,
        "Matching",
        StringComparison.OrdinalIgnoreCase
    ) Then

            Return "Matching"
        End If

        ' Any value outside the four accepted names ends here.
        Throw New ArgumentException(
        "Question type must be TrueFalse, MultipleChoice, WordBank, or Matching.",
        NameOf(questionType)
    )
    End Function

    Private Shared Sub ValidateFiniteNonnegativeNumber(
        value As Double,
        parameterName As String,
        displayName As String
    )

        ' NaN must be tested on its own, because every comparison with NaN is false, so "value <
        ' 0.0" alone would let NaN through. Infinity is rejected because it would never fail the
        ' page-bounds test in a meaningful way.
        If Double.IsNaN(value) OrElse
       Double.IsInfinity(value) OrElse
       value < 0.0 Then

            Throw New ArgumentOutOfRangeException(
            parameterName,
            String.Format(
                "{0} must be zero or greater.",
                displayName
            )
        )
        End If
    End Sub

    Private Shared Sub ValidateFinitePositiveNumber(
        value As Double,
        parameterName As String,
        displayName As String
    )

        ' Same NaN and infinity checks as above, but zero also fails here.
        If Double.IsNaN(value) OrElse
       Double.IsInfinity(value) OrElse
       value <= 0.0 Then

            Throw New ArgumentOutOfRangeException(
            parameterName,
            String.Format(
                "{0} must be greater than zero.",
                displayName
            )
        )
        End If
    End Sub

    ''' <summary>
    ''' Empty or whitespace-only text becomes Nothing, which is later stored as NULL. Other text is
    ''' trimmed, so "  Part A " is stored as "Part A".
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
    ''' Returns the trimmed JSON text, or "{}" when it is blank. Any JSON value that parses is
    ''' accepted, including arrays and scalars. The stored text is the trimmed input, not a
    ''' reformatted copy.
    ''' </summary>
    Private Shared Function NormalizeAndValidateJson(
        jsonText As String
    ) As String

        Dim normalized =
        If(jsonText, String.Empty).Trim()

        If normalized.Length = 0 Then
            normalized = "{}"
        End If

        Try
            ' The parsed document is disposed straight away. Only parsing without an exception
            ' matters here.
            Using document = JsonDocument.Parse(normalized)
                ' Intentionally empty. Parsing validates the JSON.
            End Using
        Catch ex As JsonException
            ' The JsonException becomes an ArgumentException named after the parameter, with the
            ' original kept as the inner exception.
            Throw New ArgumentException(
            "Block definition JSON is invalid.",
            NameOf(jsonText),
            ex
        )
        End Try

        Return normalized
    End Function

    ''' <summary>
    ''' Rejects zero and negative IDs with the caller's message, before any query is run.
    ''' </summary>
    Private Shared Sub ValidatePositiveID(
        identifierValue As Integer,
        parameterName As String,
        errorMessage As String
    )

        If identifierValue <= 0 Then
            Throw New ArgumentOutOfRangeException(
            parameterName,
            errorMessage
        )
        End If
    End Sub

    ''' <summary>
    ''' Converts Nothing to DBNull.Value so a missing optional text binds as SQL NULL; other strings
    ''' pass through unchanged.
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
    ''' Turns a NULL column into Nothing instead of letting GetString throw.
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

    ''' <summary>
    ''' Holds the version state read inside a write transaction: the page size used for the bounds
    ''' check, plus the status and lock flag used for the modify check.
    ''' </summary>
    Private NotInheritable Class VersionContextData

        Public Property ExamSheetVersionID As Integer
        Public Property LogicalWidthMm As Double
        Public Property LogicalHeightMm As Double
        ''' <summary>
        ''' Defaults to an empty string, so an unset status is never Nothing and does not match
        ''' "Archived".
        ''' </summary>
        Public Property VersionStatus As String =
        String.Empty
        Public Property IsLocked As Boolean

    End Class

End Class
