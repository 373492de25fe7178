' Stores essay items per subject in a SQLite table of the question bank database, and creates the
' table on demand before every operation. SaveBatch validates every item first, passes the license
' monitor, then inserts all rows in one transaction. A content hash combined with a unique
' constraint makes repeats within a subject count as duplicates rather than errors. DeleteAllItems
' passes a license check, writes and verifies a full database backup, and only then clears the
' table in a transaction. All members are Shared.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Subject-scoped essay entries; stores text, model answer and maximum score only.</summary>
Public NotInheritable Class OMREssayItemStore
    ''' <summary>
    ''' The private constructor prevents instances, since the class only exposes Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Essay metadata for the question bank.</summary>
    Public NotInheritable Class EssayItem
        Public Property Id As Long
        Public Property SubjectUid As String = String.Empty
        Public Property Text As String = String.Empty
        Public Property ModelAnswer As String = String.Empty
        Public Property MaxScore As Integer = 1
    End Class

    ''' <summary>
    ''' Per call of SaveBatch, Added plus Duplicates equals the number of input rows when the batch
    ''' commits.
    ''' </summary>
    Public NotInheritable Class BatchResult
        Public Property Added As Integer
        Public Property Duplicates As Integer
    End Class

    Public NotInheritable Class BulkItemDeletionReceipt
        Public Property Count As Long
        ''' <summary>
        ''' Stays empty when nothing was deleted.
        ''' </summary>
        Public Property BackupPath As String = String.Empty
    End Class

    ''' <summary>
    ''' Idempotent, so it is safe to run on every connection. The CHECK limits match Validate.
    ''' UNIQUE(Subject_UID,Content_Hash) rejects identical content within one subject but allows it
    ''' under another subject.
    ''' </summary>
    Private Shared Sub EnsureTable(cn As Microsoft.Data.Sqlite.SqliteConnection)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "CREATE TABLE IF NOT EXISTS EssayReusableItems (" &
                "Essay_ID INTEGER PRIMARY KEY AUTOINCREMENT," &
                "Subject_UID TEXT NOT NULL," &
                "Essay_Text TEXT NOT NULL CHECK(length(trim(Essay_Text))>0)," &
                "Model_Answer TEXT NOT NULL DEFAULT ''," &
                "Max_Score INTEGER NOT NULL CHECK(Max_Score BETWEEN 1 AND 1000)," &
                "Content_Hash TEXT NOT NULL," &
                "Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP," &
                "UNIQUE(Subject_UID,Content_Hash));" &
                "CREATE INDEX IF NOT EXISTS IX_EssayReusableItems_Subject ON EssayReusableItems(Subject_UID);"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Text length is measured after trimming, while the model answer length is measured untrimmed.
    ''' A Nothing model answer counts as empty. The subject is only required to be non-blank.
    ''' </summary>
    Private Shared Sub Validate(item As EssayItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.SubjectUid) Then Throw New ArgumentException("Essay subject is required.")
        If String.IsNullOrWhiteSpace(item.Text) OrElse item.Text.Trim().Length > 4000 Then Throw New ArgumentException("Essay text must contain 1-4000 characters.")
        If If(item.ModelAnswer, String.Empty).Length > 8000 Then Throw New ArgumentException("Model answer cannot exceed 8000 characters.")
        If item.MaxScore < 1 OrElse item.MaxScore > 1000 Then Throw New ArgumentException("Essay maximum score must be a whole number from 1 to 1000.")
    End Sub

    ''' <summary>
    ''' Joins the trimmed text, the trimmed answer and the score with character 30, so text cannot
    ''' shift across field boundaries and still match. The result is SHA-256 as 64 uppercase hex
    ''' characters. The subject is left out because the unique constraint pairs the hash with
    ''' Subject_UID. Items that differ only in surrounding whitespace hash the same.
    ''' </summary>
    Private Shared Function ContentHash(item As EssayItem) As String
        Dim canonical As String = item.Text.Trim() & ChrW(30) & (If(item.ModelAnswer, String.Empty)).Trim() & ChrW(30) & item.MaxScore.ToString(CultureInfo.InvariantCulture)
        Return BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(canonical))).Replace("-", "")
    End Function

    Public Shared Function SaveBatch(items As IEnumerable(Of EssayItem)) As BatchResult
        If items Is Nothing Then Throw New ArgumentNullException(NameOf(items))
        ' The input is copied once and fully validated before anything touches the database, so
        ' one bad row aborts the whole batch.
        Dim rows As New List(Of EssayItem)(items)
        For Each row In rows : Validate(row) : Next
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        Dim result As New BatchResult()
        Using cn = QuestionBankRepository.OpenConnection()
            EnsureTable(cn)
            ' If any insert throws, the transaction is disposed without Commit and the batch
            ' leaves no rows.
            Using tx = cn.BeginTransaction()
                For Each row In rows
                    Using cmd = cn.CreateCommand()
                        cmd.Transaction = tx
                        cmd.CommandText = "INSERT OR IGNORE INTO EssayReusableItems (Subject_UID,Essay_Text,Model_Answer,Max_Score,Content_Hash) VALUES ($subject,$text,$answer,$score,$hash);"
                        cmd.Parameters.AddWithValue("$subject", row.SubjectUid.Trim())
                        cmd.Parameters.AddWithValue("$text", row.Text.Trim())
                        cmd.Parameters.AddWithValue("$answer", (If(row.ModelAnswer, String.Empty)).Trim())
                        cmd.Parameters.AddWithValue("$score", row.MaxScore)
                        cmd.Parameters.AddWithValue("$hash", ContentHash(row))
                        ' INSERT OR IGNORE affects zero rows on a hash conflict, which is then
                        ' counted as a duplicate. Repeats inside the same batch are caught too,
                        ' because earlier rows are visible within the transaction.
                        If cmd.ExecuteNonQuery() = 1 Then result.Added += 1 Else result.Duplicates += 1
                    End Using
                Next
                tx.Commit()
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Counts every subject's reusable essay items.</summary>
    Public Shared Function CountAllItems() As Long
        ' Counts rows across all subjects, with no license check.
        Using cn = QuestionBankRepository.OpenConnection() : EnsureTable(cn)
            Using cmd = cn.CreateCommand() : cmd.CommandText = "SELECT COUNT(*) FROM EssayReusableItems;" : Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) : End Using
        End Using
    End Function

    ''' <summary>Backs up the database and then clears every essay item.</summary>
    Public Shared Function DeleteAllItems() As BulkItemDeletionReceipt
        ' The license check runs before any connection is opened or any file is written.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        Using cn = QuestionBankRepository.OpenConnection() : EnsureTable(cn)
            Dim count As Long
            Using cmd = cn.CreateCommand() : cmd.CommandText = "SELECT COUNT(*) FROM EssayReusableItems;" : count = Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) : End Using
            ' An empty table returns Count 0 with no backup file and an empty BackupPath.
            If count = 0 Then Return New BulkItemDeletionReceipt() With {.Count = 0}
            Dim folder = IO.Path.Combine(OMRUserStorage.Root, "UserBackups") : IO.Directory.CreateDirectory(folder)
            ' The timestamp plus eight GUID characters keeps two deletions in the same second from
            ' writing to the same file.
            Dim backupPath = IO.Path.Combine(folder, "BeforeDeleteAllEssayItems_" & DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".db")
            Try
                ' Pooling is off so the file is released on close. Verification can then reopen it
                ' and the failure path can delete it.
                Dim destinationBuilder As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder() With {
                    .DataSource = backupPath,
                    .Mode = Microsoft.Data.Sqlite.SqliteOpenMode.ReadWriteCreate,
                    .Pooling = False}
                Using destination As New Microsoft.Data.Sqlite.SqliteConnection(destinationBuilder.ToString())
                    destination.Open()
                    ' Copies the whole source database, not just the essay table.
                    cn.BackupDatabase(destination)
                End Using
                ' Reopens the written file read-only, so the checks read what actually landed on
                ' disk.
                Dim verifyBuilder As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder() With {
                    .DataSource = backupPath,
                    .Mode = Microsoft.Data.Sqlite.SqliteOpenMode.[ReadOnly],
                    .Pooling = False}
                Using verify As New Microsoft.Data.Sqlite.SqliteConnection(verifyBuilder.ToString())
                    verify.Open()
                    Using command = verify.CreateCommand()
                        command.CommandText = "PRAGMA integrity_check;"
                        If Not String.Equals(Convert.ToString(command.ExecuteScalar(), CultureInfo.InvariantCulture), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Essay Item Bank backup failed integrity verification.")
                    End Using
                    Using command = verify.CreateCommand()
                        command.CommandText = "PRAGMA foreign_key_check;"
                        Using reader = command.ExecuteReader()
                            ' foreign_key_check returns one row per violation, so any row fails
                            ' the backup.
                            If reader.Read() Then Throw New InvalidOperationException("Essay Item Bank backup failed foreign-key verification.")
                        End Using
                    End Using
                End Using
            Catch
                ' The partial backup is deleted on a best-effort basis, then the original
                ' exception is rethrown with the table untouched.
                Try
                    If IO.File.Exists(backupPath) Then IO.File.Delete(backupPath)
                Catch
                End Try
                Throw
            End Try
            ' Runs only after a verified backup. If the delete fails, the rollback's own errors
            ' are swallowed so the original exception surfaces, and the backup file remains on
            ' disk.
            Using tx = cn.BeginTransaction()
                Try
                    Using cmd = cn.CreateCommand() : cmd.Transaction = tx : cmd.CommandText = "DELETE FROM EssayReusableItems;" : cmd.ExecuteNonQuery() : End Using
                    tx.Commit()
                Catch
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
            ' Count is the number of rows read before the delete on the same connection.
            Return New BulkItemDeletionReceipt() With {.Count = count, .BackupPath = backupPath}
        End Using
    End Function

    Public Shared Function GetItems(subjectUid As String) As List(Of EssayItem)
        Dim rows As New List(Of EssayItem)()
        ' A blank subject returns an empty list without opening the database.
        If String.IsNullOrWhiteSpace(subjectUid) Then Return rows
        Using cn = QuestionBankRepository.OpenConnection()
            EnsureTable(cn)
            Using cmd = cn.CreateCommand()
                ' The trimmed subject matches values stored trimmed by SaveBatch. Descending IDs
                ' list the newest items first.
                cmd.CommandText = "SELECT Essay_ID,Subject_UID,Essay_Text,Model_Answer,Max_Score FROM EssayReusableItems WHERE Subject_UID=$subject ORDER BY Essay_ID DESC;"
                cmd.Parameters.AddWithValue("$subject", subjectUid.Trim())
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        rows.Add(New EssayItem() With {.Id = r.GetInt64(0), .SubjectUid = r.GetString(1), .Text = r.GetString(2), .ModelAnswer = r.GetString(3), .MaxScore = r.GetInt32(4)})
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function
End Class
