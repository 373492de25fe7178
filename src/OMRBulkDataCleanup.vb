' Empties one data area (question bank, students or grading results), but first copies its whole
' SQLite database to a timestamped snapshot file and checks that copy. Execute asks the license
' operation monitor first and then counts what is affected. It returns early when nothing is
' affected; otherwise it writes and validates the snapshot, then runs the area's statements in one
' transaction. The snapshot must succeed before any row changes: if it fails, the partial file is
' removed and nothing is deleted. CountItems uses the same counting query, so a preview matches
' the count in the receipt.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

Public NotInheritable Class OMRBulkDataCleanup

    Public Enum DataArea
        QuestionBank
        Students
        GradingResults
    End Enum

    ''' <summary>
    ''' Result of Execute. Count is the number counted before the change, and BackupPath stays empty
    ''' when nothing was counted and no snapshot was taken.
    ''' </summary>
    Public NotInheritable Class CleanupReceipt
        Public Property Count As Long
        Public Property BackupPath As String = String.Empty
    End Class

    ''' <summary>
    ''' Private constructor; every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CountItems(area As DataArea) As Long
        Using connection As SqliteConnection = OpenAreaConnection(area)
            Return CountItemsOnConnection(connection, area)
        End Using
    End Function

    ''' <summary>
    ''' The operation is reported to the monitor before the block check, and a blocked run throws
    ''' before any connection opens. The key is the prefix plus the enum name, for example
    ''' "BulkCleanup.Students".
    ''' </summary>
    Public Shared Function Execute(area As DataArea) As CleanupReceipt
        Const operationName As String = "BulkCleanup."
        OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            operationName & area.ToString())
        If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting,
            operationName & area.ToString()) Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' One connection serves the count, the snapshot source and the transaction, so all three
        ' see the same database file chosen by OpenAreaConnection.
        Using connection As SqliteConnection = OpenAreaConnection(area)
            Dim count As Long = CountItemsOnConnection(connection, area)
            ' When nothing is counted there is no snapshot file and no statement runs; the receipt
            ' has Count 0 and an empty BackupPath.
            If count = 0 Then
                Return New CleanupReceipt() With {.Count = 0}
            End If

            Dim backupDir As String = Path.Combine(OMRUserStorage.Root, "UserBackups")
            Directory.CreateDirectory(backupDir)
            ' The name holds the area, the local time to the second and eight hex digits from a
            ' new GUID, so two runs in the same second get different files.
            Dim backupPath As String = Path.Combine(
                backupDir,
                "BeforeBulkDelete_" & area.ToString() & "_" &
                DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & "_" &
                Guid.NewGuid().ToString("N").Substring(0, 8) & ".db")

            Try
                ' Pooling is off so that disposing the connection closes the file, letting
                ' ValidateSnapshot reopen it and File.Delete remove it.
                Dim builder As New SqliteConnectionStringBuilder() With {
                    .DataSource = backupPath,
                    .Mode = SqliteOpenMode.ReadWriteCreate,
                    .Pooling = False
                }
                Using backup As New SqliteConnection(builder.ToString())
                    backup.Open()
                    ' BackupDatabase copies the whole source database into the new file, not only
                    ' the tables of this area.
                    connection.BackupDatabase(backup)
                End Using
                ValidateSnapshot(backupPath)
            Catch
                Try
                    If File.Exists(backupPath) Then
                        File.Delete(backupPath)
                    End If
                Catch
                End Try
                Throw
            End Try

            Using transaction As SqliteTransaction = connection.BeginTransaction()
                Try
                    ' Question and student rows still referenced by usage history or exam sheets
                    ' are kept but deactivated. The DELETE must run before the UPDATE: after the
                    ' UPDATE no row has Is_Active=1, and the DELETE would match nothing.
                    Select Case area
                        Case DataArea.QuestionBank
                            ExecuteSql(connection, transaction,
                                "DELETE FROM Questions WHERE Is_Active=1 " &
                                "AND NOT EXISTS (SELECT 1 FROM QuestionUsageHistory u WHERE u.Question_ID=Questions.Question_ID);")
                            ExecuteSql(connection, transaction,
                                "UPDATE Questions SET Is_Active=0, Question_Status='Archived', Updated_At=CURRENT_TIMESTAMP " &
                                "WHERE Is_Active=1;")
                        Case DataArea.Students
                            ExecuteSql(connection, transaction,
                                "DELETE FROM Students WHERE Is_Active=1 " &
                                "AND NOT EXISTS (SELECT 1 FROM StudentExamSheets s WHERE s.Student_ID=Students.Student_ID);")
                            ExecuteSql(connection, transaction,
                                "UPDATE Students SET Is_Active=0, Updated_At=CURRENT_TIMESTAMP WHERE Is_Active=1;")
                        ' Grading results are removed outright across the result tables; the inbox
                        ' table is cleared only if this database has it.
                        Case DataArea.GradingResults
                            ExecuteSql(connection, transaction, "DELETE FROM ResultImages;")
                            ExecuteSql(connection, transaction, "DELETE FROM StudentQuestionResults;")
                            ExecuteSql(connection, transaction, "DELETE FROM StudentExamResults;")
                            If TableExists(connection, "MobileGradingResultInbox") Then
                                ExecuteSql(connection, transaction, "DELETE FROM MobileGradingResultInbox;")
                            End If
                    End Select
                    transaction.Commit()
                Catch
                    Try
                        transaction.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using

            Return New CleanupReceipt() With {
                .Count = count,
                .BackupPath = backupPath
            }
        End Using
    End Function

    ''' <summary>
    ''' Question bank data comes from its own repository connection; students and grading results
    ''' share the main database connection.
    ''' </summary>
    Private Shared Function OpenAreaConnection(area As DataArea) As SqliteConnection
        If area = DataArea.QuestionBank Then
            Return QuestionBankRepository.OpenConnection()
        End If
        Return OMRDatabaseManager.OpenConnection()
    End Function

    ''' <summary>
    ''' For grading results the count is exam result rows plus inbox rows when that table exists;
    ''' for example, 12 results and 3 inbox rows give 15. Image and per-question rows are not
    ''' counted.
    ''' </summary>
    Private Shared Function CountItemsOnConnection(connection As SqliteConnection,
                                                   area As DataArea) As Long
        Dim sql As String
        Select Case area
            Case DataArea.QuestionBank
                sql = "SELECT COUNT(*) FROM Questions WHERE Is_Active=1;"
            Case DataArea.Students
                sql = "SELECT COUNT(*) FROM Students WHERE Is_Active=1;"
            Case Else
                sql = "SELECT COUNT(*) FROM StudentExamResults;"
                If TableExists(connection, "MobileGradingResultInbox") Then
                    sql = "SELECT (SELECT COUNT(*) FROM StudentExamResults) + " &
                          "(SELECT COUNT(*) FROM MobileGradingResultInbox);"
                End If
        End Select

        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            Return Convert.ToInt64(command.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' EXISTS yields 0 or 1, and the table name is bound as a parameter rather than spliced into
    ''' the SQL.
    ''' </summary>
    Private Shared Function TableExists(connection As SqliteConnection,
                                         tableName As String) As Boolean
        Using command As SqliteCommand = connection.CreateCommand()
            command.CommandText =
                "SELECT EXISTS(SELECT 1 FROM sqlite_master WHERE type='table' AND name=$name);"
            command.Parameters.AddWithValue("$name", tableName)
            Return Convert.ToInt32(command.ExecuteScalar(), CultureInfo.InvariantCulture) = 1
        End Using
    End Function

    ''' <summary>
    ''' Each command is tied to the open transaction, which Microsoft.Data.Sqlite requires for
    ''' commands on a connection with an active transaction.
    ''' </summary>
    Private Shared Sub ExecuteSql(connection As SqliteConnection,
                                  transaction As SqliteTransaction,
                                  sql As String)
        Using command As SqliteCommand = connection.CreateCommand()
            command.Transaction = transaction
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reopens the snapshot read-only and throws InvalidDataException unless integrity_check
    ''' returns the single value "ok" and foreign_key_check returns no rows; each row from the
    ''' latter is one violation.
    ''' </summary>
    Private Shared Sub ValidateSnapshot(backupPath As String)
        Dim builder As New SqliteConnectionStringBuilder() With {
            .DataSource = backupPath,
            .Mode = SqliteOpenMode.ReadOnly,
            .Pooling = False
        }
        Using connection As New SqliteConnection(builder.ToString())
            connection.Open()

            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "PRAGMA integrity_check;"
                Dim result As String =
                    Convert.ToString(command.ExecuteScalar(), CultureInfo.InvariantCulture)
                If Not String.Equals(result, "ok", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("SQLite backup integrity check failed.")
                End If
            End Using

            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = "PRAGMA foreign_key_check;"
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If reader.Read() Then
                        Throw New InvalidDataException("SQLite backup foreign-key check failed.")
                    End If
                End Using
            End Using
        End Using
    End Sub

End Class
