' Stores reusable question items and their answer options in two SQLite tables that are created on
' first use, and reads, imports and deletes them. Every public entry point opens its own
' connection and calls CheckTables before any other SQL. The save paths narrow towards InsertPart:
' SaveItems calls SaveItem, SaveItem calls SaveStandalone, SaveStandalone calls CaptureQuestion,
' and CaptureQuestion calls InsertPart. InsertPart skips an item when a signature built from its
' content matches an active item of the same subject and type. The create and delete paths ask
' OMRLicenseOperationMonitor first and throw when it blocks them.
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Public NotInheritable Class OMRReusableQuestionItemStore
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so it is used only through
    ''' its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One answer option in memory. Number is the option's position, Code is the short label
    ''' matched against a comma-separated answer code, and IsCorrect marks it as a right answer.
    ''' </summary>
    Public NotInheritable Class SavedOption
        Public Property Number As Integer
        Public Property Code As String = String.Empty
        Public Property Text As String = String.Empty
        Public Property IsCorrect As Boolean

        Public Sub New()
        End Sub

        Public Sub New(number As Integer, code As String, text As String, isCorrect As Boolean)
            Me.Number = number : Me.Code = code : Me.Text = text : Me.IsCorrect = isCorrect
        End Sub
    End Class

    ''' <summary>
    ''' One reviewed item waiting to be saved by SaveItems.
    ''' </summary>
    Public NotInheritable Class StagingItem
        ''' <summary>
        ''' When Options is Nothing or empty, SaveItems builds the options from Answer instead.
        ''' </summary>
        Public ReadOnly Property SubjectUid As String
        Public ReadOnly Property TypeCode As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property Answer As String
        Public ReadOnly Property Options As List(Of SavedOption)

        Public Sub New(subjectUid As String, typeCode As String, text As String, answer As String, options As List(Of SavedOption))
            Me.SubjectUid = subjectUid : Me.TypeCode = typeCode : Me.Text = text : Me.Answer = answer : Me.Options = options
        End Sub
    End Class

    ''' <summary>
    ''' The item list shows a True/False statement after its answer mark ("✔ " or "✖ "). This
    ''' removes that mark and trims the statement.
    ''' </summary>
    Public Shared Function StatementFromDisplayPrefix(value As String) As String
        ' The first Trim lets a mark that follows leading spaces still be removed. TrimStart drops
        ' any run of marks, so "  ✔ The sky is blue " and "✔✖ The sky is blue" both become "The
        ' sky is blue".
        Return If(value, String.Empty).Trim().TrimStart("✔"c, "✖"c).Trim()
    End Function

    ''' <summary>
    ''' Saves one item with the given options. Returns 1 when inserted, or 0 for a duplicate.
    ''' </summary>
    Public Shared Function SaveItem(subjectUid As String, typeCode As String, text As String, options As List(Of SavedOption)) As Integer
        ' The options are copied into a fresh SavedItem, so the caller's list is not stored.
        Dim item As New SavedItem() With {.SubjectUid = subjectUid, .TypeCode = typeCode, .Text = text}
        item.Options.AddRange(options)
        ' Only the first correct option supplies AnswerCode and AnswerText. Every option still
        ' keeps its own IsCorrect flag, and those flags decide correctness in SaveStandalone and
        ' InsertPart.
        Dim correct = options.FirstOrDefault(Function(o) o.IsCorrect)
        If correct IsNot Nothing Then item.AnswerCode = correct.Code : item.AnswerText = correct.Text
        Return SaveStandalone(item)
    End Function

    ''' <summary>
    ''' Saves one item from its answer alone. A True/False answer ("T", "F", "True" or "False") gets
    ''' the options T and F. A Matching or WordBank answer becomes the single correct option.
    ''' </summary>
    Public Shared Function SaveItem(subjectUid As String, typeCode As String, text As String, answer As String) As Integer
        ' Canonical turns Nothing into an empty string, so the checks below never see Nothing.
        Dim answerValue = Canonical(answer)
        ' A True/False item always gets the two options T and F. Any answer other than T, F, True
        ' or False leaves both unmarked, and SaveStandalone then throws "Select the correct
        ' answer". An empty True/False answer therefore fails there rather than at the
        ' empty-answer check below.
        If String.Equals(typeCode, "TrueFalse", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(answerValue, "True", StringComparison.OrdinalIgnoreCase) Then answerValue = "T"
            If String.Equals(answerValue, "False", StringComparison.OrdinalIgnoreCase) Then answerValue = "F"
            ' For example, the answer " true " becomes "True", then "T", giving option 1 T
            ' (correct) and option 2 F (incorrect).
            Return SaveItem(subjectUid, typeCode, text, New List(Of SavedOption) From {New SavedOption(1, "T", "T", answerValue = "T"), New SavedOption(2, "F", "F", answerValue = "F")})
        End If
        ' This check only runs for types other than True/False, because a single correct option
        ' needs some text.
        If answerValue.Length = 0 Then Throw New InvalidOperationException("Enter the correct answer before saving the item.")
        ' A WordBank answer "apple" becomes option 1 with code "1". Other types get code "A". A
        ' MultipleChoice item that reaches this path has only one option, and InsertPart turns
        ' away any MultipleChoice item with fewer than two, so the call returns 0.
        Return SaveItem(subjectUid, typeCode, text, New List(Of SavedOption) From {New SavedOption(1, If(String.Equals(typeCode, "WordBank", StringComparison.OrdinalIgnoreCase), "1", "A"), answerValue, True)})
    End Function

    ''' <summary>
    ''' Saves each staged item in turn and returns how many were inserted.
    ''' </summary>
    Public Shared Function SaveItems(items As IEnumerable(Of StagingItem)) As Integer
        Dim added = 0
        ' Each item is saved separately, so its own license check and connection apply. An
        ' exception part-way leaves the items already saved in place.
        For Each item In items
            ' A non-empty option list wins over Answer, even when Answer is also filled in.
            If item.Options IsNot Nothing AndAlso item.Options.Count > 0 Then
                added += SaveItem(item.SubjectUid, item.TypeCode, item.Text, item.Options)
            Else
                added += SaveItem(item.SubjectUid, item.TypeCode, item.Text, item.Answer)
            End If
        Next
        Return added
    End Function

    ''' <summary>
    ''' The item shape used by GetItems and SaveStandalone. Score is Nothing when the stored
    ''' definition has no numeric "score".
    ''' </summary>
    Public NotInheritable Class SavedItem
        Public Property Id As Long
        Public Property SubjectUid As String = String.Empty
        Public Property TypeCode As String = String.Empty
        Public Property Text As String = String.Empty
        Public Property AnswerCode As String = String.Empty
        Public Property AnswerText As String = String.Empty
        Public Property Score As Decimal?
        Public Property Options As New List(Of SavedOption)()
    End Class

    ''' <summary>
    ''' Added counts inserted parts. Duplicates counts every part InsertPart declined, which
    ''' includes parts turned away for having no correct option as well as true duplicates.
    ''' </summary>
    Public NotInheritable Class JsonPartsImportResult
        Public Property Added As Integer
        Public Property Duplicates As Integer
    End Class

    ''' <summary>
    ''' Count is the number of item rows that existed before the delete. BackupPath stays empty when
    ''' there was nothing to delete and so no backup was made.
    ''' </summary>
    Public NotInheritable Class BulkItemDeletionReceipt
        Public Property Count As Long
        Public Property BackupPath As String = String.Empty
    End Class

    Private Shared Function Supported(typeCode As String) As Boolean
        ' The comparison ignores case and treats Nothing as an empty string, so Nothing is never
        ' supported.
        Return {"TrueFalse", "MultipleChoice", "Matching", "WordBank"}.Contains(If(typeCode, ""), StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function Canonical(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Public Shared Function NormalizePartText(value As String) As String
        ' Runs of any whitespace become one space after trimming. For example, " A \t b\n c "
        ' becomes "A b c". InsertPart uses this for its same-text comparison.
        Return System.Text.RegularExpressions.Regex.Replace(If(value, String.Empty).Trim(), "\s+", " ")
    End Function

    ''' <summary>
    ''' Runs before every query on a connection. It first does a cheap count of the two tables in
    ''' sqlite_master, and only when fewer than two exist does it run the create statements.
    ''' </summary>
    Private Shared Sub CheckTables(connection As SqliteConnection)
        Using check = connection.CreateCommand()
            check.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name IN ('ReusableQuestionItems','ReusableQuestionItemOptions');"
            If Convert.ToInt32(check.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) = 2 Then Exit Sub
        End Using
        ' Because every statement uses IF NOT EXISTS, a database that already has only one of the
        ' two tables gets just the missing one and its indexes, inside a single transaction.
        Using tx = connection.BeginTransaction()
            Using cmd = connection.CreateCommand()
                cmd.Transaction = tx
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS ReusableQuestionItems (Item_ID INTEGER PRIMARY KEY AUTOINCREMENT,Item_UID TEXT NOT NULL UNIQUE,Subject_UID TEXT NOT NULL,Question_Type_Code TEXT NOT NULL CHECK (Question_Type_Code IN ('TrueFalse','MultipleChoice','Matching','WordBank')),Item_Text TEXT NOT NULL CHECK (length(trim(Item_Text)) > 0),Correct_Answer_Code TEXT,Correct_Answer_Text TEXT,Difficulty_Level INTEGER NOT NULL DEFAULT 3 CHECK (Difficulty_Level BETWEEN 1 AND 5),Grade_Label TEXT,Lesson_Label TEXT,Item_Definition_JSON TEXT NOT NULL DEFAULT '{}',Source_Question_UID TEXT,Source_Question_Part_UID TEXT,Is_Active INTEGER NOT NULL DEFAULT 1 CHECK (Is_Active IN (0,1)),Created_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,Updated_At TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP,FOREIGN KEY (Question_Type_Code) REFERENCES QuestionTypes(Question_Type_Code) ON UPDATE CASCADE ON DELETE RESTRICT,FOREIGN KEY (Difficulty_Level) REFERENCES DifficultyLevels(Difficulty_Level) ON UPDATE CASCADE ON DELETE RESTRICT);"
                cmd.ExecuteNonQuery()
                ' Option_Number must be at least 1 and unique per item, which is why InsertPart
                ' renumbers the options it keeps from 1 upwards.
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS ReusableQuestionItemOptions (Item_Option_ID INTEGER PRIMARY KEY AUTOINCREMENT,Item_ID INTEGER NOT NULL,Option_Number INTEGER NOT NULL CHECK (Option_Number >= 1),Option_Code TEXT,Option_Text TEXT NOT NULL,Is_Correct INTEGER NOT NULL DEFAULT 0 CHECK (Is_Correct IN (0,1)),Option_JSON TEXT NOT NULL DEFAULT '{}',FOREIGN KEY (Item_ID) REFERENCES ReusableQuestionItems(Item_ID) ON UPDATE CASCADE ON DELETE CASCADE,UNIQUE (Item_ID, Option_Number));"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE INDEX IF NOT EXISTS IX_ReusableQuestionItems_Lookup ON ReusableQuestionItems(Subject_UID,Question_Type_Code,Is_Active,Difficulty_Level);"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE INDEX IF NOT EXISTS IX_ReusableQuestionItems_Source ON ReusableQuestionItems(Source_Question_UID,Source_Question_Part_UID);"
                cmd.ExecuteNonQuery()
            End Using
            tx.Commit()
        End Using
        ' Counting again after the commit confirms that both tables really exist before any caller
        ' goes on to use them.
        Using verify = connection.CreateCommand()
            verify.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name IN ('ReusableQuestionItems','ReusableQuestionItemOptions');"
            If Convert.ToInt32(verify.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) <> 2 Then
                Throw New InvalidOperationException("Unable to create Item Bank tables in the current database.")
            End If
        End Using
    End Sub

    Public Shared Function GetItems(subjectUid As String, typeCode As String) As List(Of SavedItem)
        Dim result As New List(Of SavedItem)()
        ' A blank subject or an unsupported type returns an empty list without opening the
        ' database.
        If String.IsNullOrWhiteSpace(subjectUid) OrElse Not Supported(typeCode) Then Return result
        Using c = QuestionBankRepository.OpenConnection()
            CheckTables(c)
            Using q = c.CreateCommand()
                ' Only active items are returned, newest first by Item_ID. COALESCE turns null
                ' answer columns into empty strings so GetString does not fail on them.
                q.CommandText = "SELECT Item_ID, Subject_UID, Question_Type_Code, Item_Text, COALESCE(Correct_Answer_Code,''), COALESCE(Correct_Answer_Text,''), Item_Definition_JSON FROM ReusableQuestionItems WHERE Is_Active=1 AND Subject_UID=$subject AND Question_Type_Code=$type ORDER BY Item_ID DESC;"
                q.Parameters.AddWithValue("$subject", subjectUid)
                q.Parameters.AddWithValue("$type", typeCode)
                Using r = q.ExecuteReader()
                    While r.Read()
                        Dim item As New SavedItem() With {.Id = r.GetInt64(0), .SubjectUid = r.GetString(1), .TypeCode = r.GetString(2), .Text = r.GetString(3), .AnswerCode = r.GetString(4), .AnswerText = r.GetString(5)}
                        Dim definition = r.GetString(6)
                        ' A definition that is not valid JSON is ignored and leaves Score as
                        ' Nothing. A "score" stored as JSON null is not a Number, so it also
                        ' leaves Score as Nothing.
                        Try
                            Using doc = JsonDocument.Parse(definition)
                                Dim scoreElement As JsonElement
                                If doc.RootElement.TryGetProperty("score", scoreElement) AndAlso scoreElement.ValueKind = JsonValueKind.Number Then item.Score = scoreElement.GetDecimal()
                            End Using
                        Catch ex As JsonException

                        End Try
                        result.Add(item)
                    End While
                End Using
            End Using
            ' Options are loaded in a second pass, after the item reader is closed, with one query
            ' per item and in Option_Number order.
            For Each item In result
                Using q = c.CreateCommand()
                    q.CommandText = "SELECT Option_Number, COALESCE(Option_Code,''), Option_Text, Is_Correct FROM ReusableQuestionItemOptions WHERE Item_ID=$id ORDER BY Option_Number;"
                    q.Parameters.AddWithValue("$id", item.Id)
                    Using r = q.ExecuteReader()
                        While r.Read()
                            item.Options.Add(New SavedOption() With {.Number = r.GetInt32(0), .Code = r.GetString(1), .Text = r.GetString(2), .IsCorrect = r.GetInt32(3) <> 0})
                        End While
                    End Using
                End Using
            Next
        End Using
        Return result
    End Function

    'Captures checked JSON parts in one transaction and skips duplicates inside the same type and subject.
    Public Shared Function CaptureJsonBatch(questions As IReadOnlyList(Of QuestionBankRepository.QuestionEditData)) As JsonPartsImportResult
        ' An empty or missing selection is rejected before the license check and before any
        ' database work.
        If questions Is Nothing OrElse questions.Count = 0 Then
            Throw New InvalidOperationException("No items were selected for import.")
        End If
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        Dim result As New JsonPartsImportResult()
        Using connection = QuestionBankRepository.OpenConnection()
            CheckTables(connection)
            ' The whole batch shares one transaction. A bad group or a part without text throws
            ' before the commit, and disposing the uncommitted transaction rolls back every part
            ' already inserted from the file.
            Using tx = connection.BeginTransaction()
                For Each question In questions
                    If question Is Nothing OrElse Not Supported(question.QuestionTypeCode) OrElse String.IsNullOrWhiteSpace(question.SubjectUid) OrElse question.Parts.Count = 0 Then
                        Throw New InvalidOperationException("An invalid group of items was found in the JSON file.")
                    End If
                    For Each part In question.Parts
                        If part Is Nothing OrElse String.IsNullOrWhiteSpace(part.PartText) Then
                            Throw New InvalidOperationException("The JSON file contains an item with no text.")
                        End If
                        ' Same-text prevention is on here. Because the earlier inserts are visible
                        ' inside the transaction, two identical parts in one file count as one
                        ' added and one duplicate.
                        If InsertPart(connection, tx, question, part, True) Then
                            result.Added += 1
                        Else
                            result.Duplicates += 1
                        End If
                    Next
                Next
                tx.Commit()
            End Using
        End Using
        Return result
    End Function

    Public Shared Function CaptureQuestion(data As QuestionBankRepository.QuestionEditData) As Integer
        ' Returns 0 for Nothing or an unsupported type rather than throwing. It also does no
        ' license check of its own.
        If data Is Nothing OrElse Not Supported(data.QuestionTypeCode) Then Return 0
        Dim inserted = 0
        Using c = QuestionBankRepository.OpenConnection()
            CheckTables(c)
            Using tx = c.BeginTransaction()
                For Each p In data.Parts
                    ' Only the content signature guards against duplicates here, because same-text
                    ' prevention stays off. A part with the same text but different options or a
                    ' different score is still inserted.
                    If InsertPart(c, tx, data, p) Then inserted += 1
                Next
                tx.Commit()
            End Using
        End Using
        Return inserted
    End Function

    'Saves one standalone item so the Item Bank does not depend on the legacy Questions table.
    Public Shared Function SaveStandalone(item As SavedItem) As Integer
        ' Both validation checks run before the license check, so invalid input fails with a
        ' message about the input.
        If item Is Nothing OrElse Not Supported(item.TypeCode) Then Throw New InvalidOperationException("Select a supported item type.")
        If String.IsNullOrWhiteSpace(item.SubjectUid) OrElse String.IsNullOrWhiteSpace(item.Text) Then Throw New InvalidOperationException("Select a subject and enter the item text.")
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.CreateNew, "QuestionBank.SaveReusableItem") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        ' The item is wrapped as a one-part question with difficulty 3, so the CaptureQuestion and
        ' InsertPart path handles it like any imported question.
        Dim edit As New QuestionBankRepository.QuestionEditData() With {.SubjectUid = item.SubjectUid, .QuestionTypeCode = item.TypeCode, .DifficultyLevel = 3}
        Dim part As New QuestionBankRepository.QuestionPartData() With {.PartNumber = 1, .PartText = item.Text.Trim(), .CorrectAnswerCode = item.AnswerCode, .CorrectAnswerText = item.AnswerText, .ScoreValue = item.Score}
        ' Options belong to the question and correctness belongs to the part, so each correct
        ' option's number is recorded on the part.
        For Each [option] As SavedOption In item.Options
            edit.Options.Add(New QuestionBankRepository.QuestionOptionData() With {.OptionNumber = [option].Number, .OptionCode = [option].Code, .OptionText = [option].Text})
            If [option].IsCorrect Then part.CorrectOptionNumbers.Add([option].Number)
        Next
        ' Throws when no option is marked correct. With at least one correct option present,
        ' CaptureQuestion returns 1 for an insert or 0 when InsertPart declines.
        If Not edit.Options.Any(Function(o) part.CorrectOptionNumbers.Contains(o.OptionNumber)) Then Throw New InvalidOperationException("Select the correct answer before saving the item.")
        edit.Parts.Add(part)
        Return CaptureQuestion(edit)
    End Function

    ''' <summary>
    ''' Returns True only when an item row and its options were written inside the caller's
    ''' transaction. It returns False for empty text, same text, no usable correct option, too few
    ''' MultipleChoice options, or a matching signature. The caller owns the transaction and commits
    ''' it.
    ''' </summary>
    Private Shared Function InsertPart(connection As SqliteConnection, transaction As SqliteTransaction, data As QuestionBankRepository.QuestionEditData, part As QuestionBankRepository.QuestionPartData, Optional preventSameText As Boolean = False) As Boolean
        Dim text = Canonical(part.PartText)
        If text.Length = 0 Then Return False
        ' The same-text check ignores case and collapses whitespace. It compares against every
        ' active item of the same subject and type, so "Sky  is Blue" matches a stored "sky is
        ' blue".
        If preventSameText Then
            Dim normalized = NormalizePartText(text)
            Using q = connection.CreateCommand()
                q.Transaction = transaction
                q.CommandText = "SELECT Item_Text FROM ReusableQuestionItems WHERE Is_Active=1 AND Subject_UID=$subject AND Question_Type_Code=$type;"
                q.Parameters.AddWithValue("$subject", Canonical(data.SubjectUid))
                q.Parameters.AddWithValue("$type", data.QuestionTypeCode)
                Using r = q.ExecuteReader()
                    While r.Read()
                        If String.Equals(normalized, NormalizePartText(r.GetString(0)), StringComparison.OrdinalIgnoreCase) Then Return False
                    End While
                End Using
            End Using
        End If
        ' Explicit correct option numbers take priority over the answer code.
        Dim correctNumbers As New HashSet(Of Integer)(part.CorrectOptionNumbers)
        Dim correctCode = Canonical(part.CorrectAnswerCode)
        Dim options As New List(Of SavedOption)()
        For Each [option] In data.Options.OrderBy(Function(o) o.OptionNumber)
            Dim correct = correctNumbers.Contains([option].OptionNumber)
            ' The code list is used only when no numbers were given. A code "A, C" marks the
            ' options whose codes are A and C, ignoring case and spaces.
            If Not correct AndAlso correctNumbers.Count = 0 Then correct = correctCode.Split({","c}, StringSplitOptions.None).Any(Function(token) String.Equals(token.Trim(), Canonical([option].OptionCode), StringComparison.OrdinalIgnoreCase))
            ' AndAlso binds tighter than OrElse. For example, a Matching item whose options 2 and
            ' 4 are correct keeps just those two, while MultipleChoice and TrueFalse keep every
            ' option.
            If data.QuestionTypeCode <> "Matching" AndAlso data.QuestionTypeCode <> "WordBank" OrElse correct Then options.Add(New SavedOption() With {.Number = [option].OptionNumber, .Code = Canonical([option].OptionCode), .Text = Canonical([option].OptionText), .IsCorrect = correct})
        Next
        ' An item must keep at least one correct option, and a MultipleChoice item needs at least
        ' two options.
        If options.Count = 0 OrElse Not options.Any(Function(o) o.IsCorrect) OrElse (data.QuestionTypeCode = "MultipleChoice" AndAlso options.Count < 2) Then Return False
        Dim answerText = Canonical(part.CorrectAnswerText)
        ' With no stored answer text, the correct options' texts are joined, for example "Paris |
        ' Rome".
        If answerText.Length = 0 Then answerText = String.Join(" | ", options.Where(Function(o) o.IsCorrect).Select(Function(o) o.Text))
        ' The signature covers subject, type, text, answer code, answer text, score and each kept
        ' option. A change to any of them, even the score alone, gives a different definition and
        ' so counts as a new item.
        Dim definitionRows As New List(Of String) From {Canonical(data.SubjectUid), data.QuestionTypeCode, text, correctCode, answerText}
        definitionRows.Add(If(part.ScoreValue.HasValue, part.ScoreValue.Value.ToString(Globalization.CultureInfo.InvariantCulture), ""))
        For Each [option] In options
            ' Fields within an option are separated by ChrW(31) and rows by ChrW(30), so the
            ' separators cannot be confused with ordinary text.
            definitionRows.Add([option].Number.ToString(Globalization.CultureInfo.InvariantCulture) & ChrW(31) & [option].Code & ChrW(31) & [option].Text & ChrW(31) & If([option].IsCorrect, "1", "0"))
        Next
        ' The signature is the SHA-256 of the joined rows written as 64 uppercase hex digits. It
        ' is stored with the score as JSON, and GetItems later reads the score back from there.
        Dim definition = JsonSerializer.Serialize(New With {.signature = BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(String.Join(ChrW(30), definitionRows)))).Replace("-", ""), .score = part.ScoreValue})
        Using duplicate = connection.CreateCommand()
            duplicate.Transaction = transaction
            ' The duplicate test is an exact string match on the whole definition JSON, limited to
            ' active items of the same subject and type.
            duplicate.CommandText = "SELECT COUNT(*) FROM ReusableQuestionItems WHERE Is_Active=1 AND Subject_UID=$subject AND Question_Type_Code=$type AND Item_Definition_JSON=$definition;"
            duplicate.Parameters.AddWithValue("$subject", Canonical(data.SubjectUid))
            duplicate.Parameters.AddWithValue("$type", data.QuestionTypeCode)
            duplicate.Parameters.AddWithValue("$definition", definition)
            If Convert.ToInt32(duplicate.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) > 0 Then Return False
        End Using
        Dim itemId As Long
        Using q = connection.CreateCommand()
            q.Transaction = transaction
            ' last_insert_rowid runs in the same command on the same connection, so it returns the
            ' Item_ID of the row just inserted.
            q.CommandText = "INSERT INTO ReusableQuestionItems (Item_UID,Subject_UID,Question_Type_Code,Item_Text,Correct_Answer_Code,Correct_Answer_Text,Difficulty_Level,Item_Definition_JSON) VALUES ($uid,$subject,$type,$text,$code,$answer,$difficulty,$definition); SELECT last_insert_rowid();"
            q.Parameters.AddWithValue("$uid", Guid.NewGuid().ToString("D"))
            q.Parameters.AddWithValue("$subject", Canonical(data.SubjectUid))
            q.Parameters.AddWithValue("$type", data.QuestionTypeCode)
            q.Parameters.AddWithValue("$text", text)
            q.Parameters.AddWithValue("$code", correctCode)
            q.Parameters.AddWithValue("$answer", answerText)
            ' Difficulty is clamped to the 1 to 5 range the table's CHECK requires. For example, 0
            ' becomes 1 and 7 becomes 5.
            q.Parameters.AddWithValue("$difficulty", Math.Max(1, Math.Min(5, data.DifficultyLevel)))
            q.Parameters.AddWithValue("$definition", definition)
            itemId = Convert.ToInt64(q.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
        End Using
        ' Stored options are renumbered 1, 2, 3 in order. In the Matching example above, options 2
        ' and 4 are stored as 1 and 2, which meets the per-item uniqueness and the minimum of 1.
        Dim displayNumber = 0
        For Each [option] In options
            displayNumber += 1
            Using q = connection.CreateCommand()
                q.Transaction = transaction
                q.CommandText = "INSERT INTO ReusableQuestionItemOptions (Item_ID,Option_Number,Option_Code,Option_Text,Is_Correct) VALUES($id,$number,$code,$text,$correct);"
                q.Parameters.AddWithValue("$id", itemId)
                q.Parameters.AddWithValue("$number", displayNumber)
                q.Parameters.AddWithValue("$code", [option].Code)
                q.Parameters.AddWithValue("$text", [option].Text)
                q.Parameters.AddWithValue("$correct", If([option].IsCorrect, 1, 0))
                q.ExecuteNonQuery()
            End Using
        Next
        Return True
    End Function

    Public Shared Function DeleteItem(itemId As Long) As Boolean
        ' Zero and negative ids return False without a license check or a connection.
        If itemId <= 0 Then Return False
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        Using c = QuestionBankRepository.OpenConnection()
            CheckTables(c)
            Using tx = c.BeginTransaction()
                Using q = c.CreateCommand()
                    q.Transaction = tx
                    ' Options are deleted explicitly before their item, so they are removed even
                    ' when SQLite is not enforcing the ON DELETE CASCADE foreign key on this
                    ' connection.
                    q.CommandText = "DELETE FROM ReusableQuestionItemOptions WHERE Item_ID=$id;"
                    q.Parameters.AddWithValue("$id", itemId)
                    q.ExecuteNonQuery()
                End Using
                Dim deleted As Integer
                Using q = c.CreateCommand()
                    q.Transaction = tx
                    q.CommandText = "DELETE FROM ReusableQuestionItems WHERE Item_ID=$id;"
                    q.Parameters.AddWithValue("$id", itemId)
                    deleted = q.ExecuteNonQuery()
                End Using
                tx.Commit()
                ' The result reports only whether the item row existed. An id that had options but
                ' no item still returns False.
                Return deleted > 0
            End Using
        End Using
    End Function

    Public Shared Function CountAllItems() As Long
        Using c = QuestionBankRepository.OpenConnection()
            CheckTables(c)
            Using q = c.CreateCommand()
                ' Counts inactive items as well as active ones.
                q.CommandText = "SELECT COUNT(*) FROM ReusableQuestionItems;"
                Return Convert.ToInt64(q.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        End Using
    End Function

    'Deletes every reusable Item Bank item and every option with one verified backup and a rollback-protected transaction.
    Public Shared Function DeleteAllItems() As BulkItemDeletionReceipt
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.DeleteExisting, "QuestionBank.DeleteOrArchive") Then Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        Using connection = QuestionBankRepository.OpenConnection()
            CheckTables(connection)
            ' The count is taken before the transaction and becomes the receipt's Count.
            Dim count As Long
            Using countQuery = connection.CreateCommand()
                countQuery.CommandText = "SELECT COUNT(*) FROM ReusableQuestionItems;"
                count = Convert.ToInt64(countQuery.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
            ' With nothing to delete, no backup file is made.
            If count = 0 Then Return New BulkItemDeletionReceipt() With {.Count = 0}
            Dim backupFolder = System.IO.Path.Combine(OMRUserStorage.Root, "UserBackups")
            System.IO.Directory.CreateDirectory(backupFolder)
            ' The file name has a timestamp plus 8 hex characters from a new GUID, so two runs
            ' within the same second still get different files.
            Dim backupPath = System.IO.Path.Combine(backupFolder, "BeforeDeleteAllItemBank_" & DateTime.Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture) & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".db")
            Try
                Dim backupBuilder As New SqliteConnectionStringBuilder() With {.DataSource = backupPath, .Mode = SqliteOpenMode.ReadWriteCreate, .Pooling = False}
                Using destination As New SqliteConnection(backupBuilder.ToString())
                    destination.Open()
                    ' The whole database is copied, not just the two item tables.
                    connection.BackupDatabase(destination)
                End Using
                ' Reopening the backup read-only checks the file actually written, not the live
                ' database.
                Dim verifyBuilder As New SqliteConnectionStringBuilder() With {.DataSource = backupPath, .Mode = SqliteOpenMode.ReadOnly, .Pooling = False}
                Using verifiedBackup As New SqliteConnection(verifyBuilder.ToString())
                    verifiedBackup.Open()
                    Using checkQuery = verifiedBackup.CreateCommand()
                        checkQuery.CommandText = "PRAGMA integrity_check;"
                        ' integrity_check returns the single row "ok" when the file is sound.
                        ' Anything else stops the delete.
                        If Not String.Equals(Convert.ToString(checkQuery.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture), "ok", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Item Bank backup failed integrity verification.")
                    End Using
                    Using foreignKeyQuery = verifiedBackup.CreateCommand()
                        foreignKeyQuery.CommandText = "PRAGMA foreign_key_check;"
                        Using reader = foreignKeyQuery.ExecuteReader()
                            ' foreign_key_check returns one row per violation, so any row at all
                            ' fails the verification.
                            If reader.Read() Then Throw New InvalidOperationException("Item Bank backup failed foreign-key verification.")
                        End Using
                    End Using
                End Using
            Catch
                ' A backup that failed is removed on a best-effort basis. The bare Throw then
                ' rethrows the original error, and no rows have been deleted at that point.
                Try
                    If System.IO.File.Exists(backupPath) Then System.IO.File.Delete(backupPath)
                Catch

                End Try
                Throw
            End Try
            ' Options and items are deleted in one transaction. On failure it rolls back and
            ' rethrows, and the verified backup is kept.
            Using transaction = connection.BeginTransaction()
                Try
                    Using deleteCommand = connection.CreateCommand()
                        deleteCommand.Transaction = transaction
                        deleteCommand.CommandText = "DELETE FROM ReusableQuestionItemOptions;"
                        deleteCommand.ExecuteNonQuery()
                        deleteCommand.CommandText = "DELETE FROM ReusableQuestionItems;"
                        deleteCommand.ExecuteNonQuery()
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
            Return New BulkItemDeletionReceipt() With {.Count = count, .BackupPath = backupPath}
        End Using
    End Function

    Public Shared Function ImportOldQuestions() As Integer
        Dim count = 0
        ' Each question found by the search is loaded in full and passed to CaptureQuestion, and
        ' the result is the total number of parts inserted.
        Dim questions = QuestionBankRepository.SearchQuestions("", "", "", Nothing)
        For Each item In questions
            If Not Supported(item.QuestionTypeCode) Then Continue For
            Dim question = QuestionBankRepository.LoadQuestion(item.QuestionId)
            ' Running this again inserts nothing for an unchanged question that is still active,
            ' because its signature matches the stored definition. A question that fails to load
            ' is skipped.
            If question IsNot Nothing Then count += CaptureQuestion(question)
        Next
        Return count
    End Function
End Class
