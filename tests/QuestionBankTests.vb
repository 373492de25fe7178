Imports System.Text.Json
Imports Microsoft.Data.Sqlite

''' <summary>
''' The question bank manager, its item bank, the AI import wizard, subjects and exam question
''' blocks, each through the program's own members on the seeded QuestionBank.db and working
''' database in the test's storage folder.
''' </summary>
Public Class QuestionBankTests

    ''' <summary>
    ''' Seeds the common subjects before reading, so the active list is not empty on a fresh
    ''' database and First() has a subject to return.
    ''' </summary>
    Private Shared Function FirstSubjectUid() As String
        SubjectRepository.EnsureCommonSubjects()
        Return SubjectRepository.GetActiveSubjects().First().SubjectUID
    End Function

    ''' <summary>
    ''' Builds a ready True/False question in memory without saving it. It has options T and F and
    ''' one part whose correct answer is option 1 (T), worth one point.
    ''' </summary>
    Private Shared Function NewQuestion(subjectUid As String, text As String) As QuestionBankRepository.QuestionEditData
        ' GetNextBankQuestionNumber is read when the data is built, so two questions built in a
        ' row may get the same number if neither has been saved yet.
        Dim data As New QuestionBankRepository.QuestionEditData With {
            .BankQuestionNumber = QuestionBankRepository.GetNextBankQuestionNumber(), .SubjectUid = subjectUid, .QuestionTypeCode = "TrueFalse",
            .QuestionText = text, .DifficultyLevel = 3, .DefaultScore = 1D, .QuestionStatus = "Ready", .UsagePolicy = "AlwaysAllowed"}
        data.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 1, .OptionCode = "T", .OptionText = "T"})
        data.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 2, .OptionCode = "F", .OptionText = "F"})
        Dim part As New QuestionBankRepository.QuestionPartData With {.PartNumber = 1, .PartText = text, .CorrectAnswerCode = "T", .CorrectText = "T", .ScoreValue = 1D}
        part.CorrectOptionNumbers.Add(1)
        data.Parts.Add(part)
        Return data
    End Function

    ''' <summary>
    ''' Selects the question type by matching the LookupItem's Value code, not its display text.
    ''' Single throws if the combo lists no item, or more than one, with that code.
    ''' </summary>
    Private Shared Sub SelectType(form As FormQuestionBankManager, typeCode As String)
        Dim combo = DirectCast(GetField(form, "ComboBoxQuestionType"), ComboBox)
        combo.SelectedItem = combo.Items.Cast(Of QuestionBankRepository.LookupItem)().Single(Function(item) item.Value = typeCode)
    End Sub

    <Fact>
    Public Sub MultipleChoiceQuestionWithOptionsAndPartSavedAndSearchedBack()
        Dim text As String = "Capital of Italy " & Guid.NewGuid().ToString("N")
        Using form As New FormQuestionBankManager()
            form.Show()
            SelectType(form, "MultipleChoice")
            DirectCast(GetField(form, "TextBoxQuestionText"), TextBox).Text = text
            Dim options = DirectCast(GetField(form, "DataGridViewOptions"), DataGridView)
            Dim addOption = DirectCast(GetField(form, "ButtonAddOption"), Button)
            ' The grid's uncommitted new row is not counted. Add Option is clicked only until two
            ' real rows exist, so rows the form already shows are reused rather than duplicated.
            While options.Rows.Cast(Of DataGridViewRow)().Count(Function(r) Not r.IsNewRow) < 2
                addOption.PerformClick()
            End While
            options.Rows(0).Cells("OptionCode").Value = "A" : options.Rows(0).Cells("OptionText").Value = "Paris"
            options.Rows(1).Cells("OptionCode").Value = "B" : options.Rows(1).Cells("OptionText").Value = "Rome"
            Dim part = DirectCast(GetField(form, "DataGridViewParts"), DataGridView).Rows(0)
            part.Cells("PartText").Value = text
            ' The correct answer is picked by option code. The search below reports it as "P01:B",
            ' which is part 1 answered with B.
            part.Cells("CorrectAnswerChoice").Value = "B"

            Dim seen As New List(Of String)()
            ' Any message box during the save is answered OK. The empty seen list then shows that
            ' the save raised no warning or error.
            Using AnswerMessageBoxes(seen, DialogResult.OK)
                DirectCast(GetField(form, "ButtonSaveQuestion"), Button).PerformClick()
            End Using
            Assert.Empty(seen)

            ' Searching by the unique text with the MultipleChoice filter must return exactly one
            ' question; Single fails on none or on several.
            Dim found = QuestionBankRepository.SearchQuestions(text, "", "MultipleChoice", Nothing).Single()
            Assert.Equal("A: Paris / B: Rome", found.OptionSummary)
            Assert.StartsWith("P01:B", found.CorrectAnswerSummary)
            Assert.Equal(1, found.PartCount)
        End Using
    End Sub

    <Fact>
    Public Sub NewItemOptionLineWithoutSeparatorIsRefusedWithAWarning()
        Using form As New FormQuestionBankManager()
            ' Runs the Load handler directly instead of showing the form, so the dialog-driven
            ' steps below start from a loaded form.
            CallMember(form, "FormQuestionBankManager_Load", form, EventArgs.Empty)
            SelectType(form, "MultipleChoice")
            Dim seen As New List(Of String)()
            Dim failures As List(Of Exception)
            Using AnswerMessageBoxes(seen)
                ' The handler is registered before the button is clicked, because the item dialog
                ' is modal and opens during the click.
                failures = WhenDialogOpens(Of Form)(Sub(dialog)
                                                        Dim layout = dialog.Controls.OfType(Of TableLayoutPanel)().Single()
                                                        layout.Controls.OfType(Of TextBox)().Single().Text = "2+2?"
                                                        ' The exact-type test keeps the plain Panel that
                                                        ' holds the option boxes. TableLayoutPanel and
                                                        ' FlowLayoutPanel also derive from Panel, so
                                                        ' OfType(Of Panel) alone would match them too.
                                                        Dim optionsPanel = layout.Controls.OfType(Of Panel)().Single(Function(p) p.GetType() Is GetType(Panel))
                                                        ' "A|3" has the separator and "B 4" does not. The
                                                        ' second line is what must trigger the refusal.
                                                        optionsPanel.Controls.OfType(Of TextBox)().Single(Function(t) t.Multiline).Text = "A|3" & Environment.NewLine & "B 4"
                                                        optionsPanel.Controls.OfType(Of TextBox)().Single(Function(t) Not t.Multiline).Text = "A"
                                                        layout.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Save Item").PerformClick()
                                                    End Sub)
                CallMember(form, "ButtonNewSavedItem_Click", GetField(form, "ButtonNewSavedItem"), EventArgs.Empty)
            End Using
            Assert.Empty(failures)
            ' Exactly one message, titled "Item Bank", is expected: the warning about the
            ' malformed option line. No other box may appear.
            Assert.Equal({"Item Bank"}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub PartScoreWithADecimalCommaIsReadInTheUsersCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses the comma as its decimal separator, so "2,5" must parse as 2.5. An
        ' invariant-culture parse would not read it as 2.5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(2.5D, DirectCast(CallMember(GetType(FormQuestionBankManager), "ParseNullableDecimal", "2,5"), Decimal?))
        Finally
            ' The thread culture is restored in Finally so later tests on the same thread are not
            ' left in German formatting.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub DeleteArchivesAUsedQuestionAndDeletesAnUnusedOne()
        Dim subjectUid = FirstSubjectUid()
        Dim usedId = QuestionBankRepository.SaveQuestion(NewQuestion(subjectUid, "Used " & Guid.NewGuid().ToString("N")))
        Dim unusedId = QuestionBankRepository.SaveQuestion(NewQuestion(subjectUid, "Unused " & Guid.NewGuid().ToString("N")))
        ' A usage history row marks the first question as used by an exam. Its deletion must then
        ' archive it instead of removing it.
        Using connection = QuestionBankRepository.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = "INSERT INTO QuestionUsageHistory (Question_ID, Exam_UID) VALUES ($id, 'exam-1');"
            command.Parameters.AddWithValue("$id", usedId)
            command.ExecuteNonQuery()
        End Using

        QuestionBankRepository.DeleteOrArchiveQuestion(usedId)
        QuestionBankRepository.DeleteOrArchiveQuestion(unusedId)

        Using connection = QuestionBankRepository.OpenConnection(), command = connection.CreateCommand()
            command.CommandText = "SELECT Question_Status || ':' || Is_Active FROM Questions WHERE Question_ID=$id;"
            command.Parameters.AddWithValue("$id", usedId)
            ' The concatenated status and flag let one scalar check both: the used question must
            ' be Archived with Is_Active set to 0.
            Assert.Equal("Archived:0", CStr(command.ExecuteScalar()))
            command.Parameters("$id").Value = unusedId
            ' ExecuteScalar returns Nothing when no row matches, which proves the unused question
            ' row was deleted.
            Assert.Null(command.ExecuteScalar())
            ' The $id parameter still holds the unused id, so this counts the deleted question's
            ' options. Zero means they were removed with it.
            command.CommandText = "SELECT COUNT(*) FROM QuestionOptions WHERE Question_ID=$id;"
            Assert.Equal(0L, CLng(command.ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub ReusableItemSavedListedAndInsertedAsAPart()
        Dim statement As String = "Water boils at 100 C " & Guid.NewGuid().ToString("N")
        Using form As New FormQuestionBankManager()
            Dim seenAtLoad As New List(Of String)()
            Using AnswerMessageBoxes(seenAtLoad, DialogResult.OK)
                form.Show()
            End Using
            Assert.Empty(seenAtLoad)
            SelectType(form, "TrueFalse")
            Dim subjectUid = CStr(CallMember(form, "GetSelectedSubjectUid", GetField(form, "ComboBoxSubject")))
            ' A saved question's parts enter the item bank after its save.
            Assert.Equal(1, OMRReusableQuestionItemStore.CaptureQuestion(NewQuestion(subjectUid, statement)))
            ' The list is refreshed by hand because the capture happened outside the form after it
            ' loaded.
            CallMember(form, "RefreshSavedItems")

            Dim list = DirectCast(GetField(form, "ListViewSavedItems"), ListView)
            ' Listed items show a "✔ " prefix before the statement, so the match has to include
            ' it.
            Dim row = list.Items.Cast(Of ListViewItem)().Single(Function(item) item.Text = "✔ " & statement)
            row.Selected = True
            DirectCast(GetField(form, "ButtonInsertSavedItem"), Button).PerformClick()

            Dim parts = DirectCast(GetField(form, "DataGridViewParts"), DataGridView).Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
            Assert.Equal(statement, CStr(parts.Single().Cells("PartText").Value))
            ' The inserted part carries its stored correct answer code, T, into the answer column.
            Assert.Equal("T", CStr(parts.Single().Cells("CorrectAnswerChoice").Value))

            ' The grids keep working after the empty first part gave way: saving reloads them.
            DirectCast(GetField(form, "TextBoxQuestionText"), TextBox).Text = statement
            Dim addOption = DirectCast(GetField(form, "ButtonAddOption"), Button)
            ' Two option rows are added so the True/False question has options when saved.
            addOption.PerformClick() : addOption.PerformClick()
            Dim seen As New List(Of String)()
            Using AnswerMessageBoxes(seen, DialogResult.OK)
                DirectCast(GetField(form, "ButtonSaveQuestion"), Button).PerformClick()
            End Using
            Assert.Empty(seen)
            ' The save must store exactly one question with this statement, confirming the
            ' reloaded grids produced valid data.
            Assert.Single(QuestionBankRepository.SearchQuestions(statement, "", "TrueFalse", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub AiJsonParsedEditedAndAddedToTheItemBankOfASeededSubjectOnAFreshDataFolder()
        Dim unique As String = Guid.NewGuid().ToString("N")
        Dim payload As AiImportPayload
        Using wizard As New FormAIImportWizard()
            ' Setting SelectedIndex from the enum value depends on the combo listing kinds in the
            ' same order as AiImportKind.
            DirectCast(GetField(wizard, "cboType"), ComboBox).SelectedIndex = CInt(AiImportKind.MultipleChoice)
            CallMember(wizard, "LoadJsonText", "{""schemaVersion"":1,""dataType"":""multiple_choice"",""questions"":[" &
                "{""text"":""2+2?"",""options"":[{""code"":""A"",""text"":""3""},{""code"":""B"",""text"":""4""}],""correctAnswer"":""B""}," &
                "{""text"":""3+3?"",""options"":[{""code"":""A"",""text"":""6""},{""code"":""B"",""text"":""7""}],""correctAnswer"":""A""}]}")
            Dim rows = DirectCast(GetField(wizard, "lstPreview"), ListView).Items
            ' Both questions in the JSON become preview rows, one per entry in the questions
            ' array.
            Assert.Equal(2, rows.Count)
            ' The row editor parses the edited record and puts it in the row's Tag.
            Using edited = JsonDocument.Parse("{""text"":""Edited " & unique & """,""options"":[{""code"":""A"",""text"":""3""},{""code"":""B"",""text"":""4""}],""correctAnswer"":""B""}")
                ' Replacing the Tag with a freshly parsed record mirrors what the row editor
                ' stores after an edit. The later steps read the edited text from the Tag.
                rows(0).Tag = FormAIImportWizard.ParseStructuredQuestion(edited.RootElement, AiImportKind.MultipleChoice)
            End Using
            CallMember(wizard, "ValidateRows")
            payload = DirectCast(CallMember(wizard, "ReviewedPayload"), AiImportPayload)
        End Using

        ' A fresh data folder holds no subjects until the common ones are seeded.
        Dim dataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        ' A data folder named after the run's GUID does not exist yet. Both the switch and the
        ' restore in Finally are followed by ForgetDatabaseInitialization.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), unique))
        ForgetDatabaseInitialization()
        Try
            ' Add to Database asks for the subject, then OMRQuestionJsonImporter offers the reviewed
            ' questions for review; saving them is refused without a lease, so the review is closed.
            Dim reviewed As New List(Of QuestionBankRepository.QuestionEditData)()
            ' The subject prompt sets "Accounting" and registers the review handler before
            ' pressing Accept, because the review dialog opens during that click.
            WhenDialogOpens(Of Form)(Sub(box)
                                         box.Controls.OfType(Of TextBox)().Single().Text = "Accounting"
                                         WhenDialogOpens(Of Form)(Sub(review)
                                                                      For Each row As DataGridViewRow In review.Controls(0).Controls.OfType(Of DataGridView)().Single().Rows
                                                                          ' Each review row's Tag carries a Data member. It is
                                                                          ' read before the review closes so the test keeps
                                                                          ' the questions that would have been saved.
                                                                          reviewed.Add(DirectCast(GetField(row.Tag, "Data"), QuestionBankRepository.QuestionEditData))
                                                                      Next
                                                                      review.Close()
                                                                  End Sub)
                                         box.AcceptButton.PerformClick()
                                     End Sub)
            ' The owner is Nothing, so the dialogs open without a parent window.
            FormAIImportWizard.ImportReviewedPayload(Nothing, payload)
            ' The reviewed items enter the item bank through the store's insert that follows the
            ' licence check.
            reviewed.ForEach(Sub(data) OMRReusableQuestionItemStore.CaptureQuestion(data))
            ' Single confirms the entered subject name resolves to one active subject in the fresh
            ' database.
            Dim accounting = SubjectRepository.GetActiveSubjects().Single(Function(subject) subject.SubjectName = "Accounting").SubjectUID
            ' Items are looked up by subject and type, then matched on the edited text. This shows
            ' the edit, not the original "2+2?", reached the bank.
            Dim saved = OMRReusableQuestionItemStore.GetItems(accounting, "MultipleChoice").Single(Function(item) item.Text = "Edited " & unique)
            Assert.Equal("B", saved.AnswerCode)
            Assert.Equal(2, saved.Options.Count)
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", dataHome)
            ForgetDatabaseInitialization()
        End Try
    End Sub

    ' After the user sorts the grid by a column, Insert Selected returns the essay item that was ticked.
    <Fact>
    Public Sub EssayItemTickedAfterSortingIsTheOneInserted()
        Dim subjectUid = FirstSubjectUid()
        Dim unique = Guid.NewGuid().ToString("N")
        ' The essay store is called once before the direct INSERT into its EssayReusableItems
        ' table.
        OMREssayItemStore.CountAllItems()
        Using connection = QuestionBankRepository.OpenConnection(), command = connection.CreateCommand()
            ' Both rows reuse their text as Content_Hash. The GUID in each text keeps these values
            ' different from other runs.
            command.CommandText = "INSERT INTO EssayReusableItems (Subject_UID, Essay_Text, Max_Score, Content_Hash) VALUES ($s, $a, 1, $a), ($s, $b, 1, $b);"
            command.Parameters.AddWithValue("$s", subjectUid)
            command.Parameters.AddWithValue("$a", "Essay A " & unique)
            command.Parameters.AddWithValue("$b", "Essay B " & unique)
            command.ExecuteNonQuery()
        End Using
        Using form As New FormEssayItemBank(subjectUid, selectionMode:=True)
            form.Show()
            Dim grid = DirectCast(form.Controls("GridEssayItems"), DataGridView)
            ' The grid fills after Show, so the test pumps messages until both inserted rows are
            ' present.
            PumpUntil(Function() grid.Rows.Count >= 2)
            ' Sorting by Essay reorders the rows, so a selection tied to the original row order
            ' would return the wrong item.
            grid.Sort(grid.Columns("Essay"), System.ComponentModel.ListSortDirection.Ascending)
            Dim row = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Essay").Value) = "Essay A " & unique)
            row.Cells("Choose").Value = True
            DirectCast(form.Controls("ButtonInsertSelected"), Button).PerformClick()
            ' SelectedEssayItems must hold only the ticked essay, A, even though the rows were
            ' resorted.
            Assert.Equal("Essay A " & unique, form.SelectedEssayItems.Single().Text)
        End Using
    End Sub

    <Fact>
    Public Sub JsonImportOfAnUnreadableFileWarnsAndSavesNothing()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".json")
        Dim seen As New List(Of String)()
        ' A file held open without sharing cannot be read.
        Using locked As New FileStream(file, FileMode.CreateNew, FileAccess.Write, FileShare.None), boxes = AnswerMessageBoxes(seen)
            WhenDialogOpens(Of Form)(Sub(dialog)
                                         ' The exact-type and DropDown tests pick the editable
                                         ' combo, into which the path is typed. A derived or
                                         ' read-only combo would not take it.
                                         dialog.Controls.OfType(Of ComboBox)().Single(Function(box) box.GetType() Is GetType(ComboBox) AndAlso box.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                         dialog.Controls.OfType(Of Button)().Single(Function(button) button.Text = "Open").PerformClick()
                                     End Sub)
            ' A failed read returns Nothing instead of a result, so nothing is imported.
            Assert.Null(OMRQuestionJsonImporter.ImportFromFile(Nothing, FirstSubjectUid(), 1D))
        End Using
        ' Exactly one message, titled "Import JSON", is expected: the read-failure warning.
        Assert.Equal({"Import JSON"}, seen)
    End Sub

    <Fact>
    Public Sub SubjectAddedThroughTheSubjectsManager()
        ' Eight hex digits of a GUID keep the name short while making it unlikely to exist
        ' already.
        Dim name As String = "Astronomy " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using form As New FormSubjectsManager()
            form.Show()
            DirectCast(GetField(form, "TextBoxSubjectName"), TextBox).Text = name
            Dim seen As New List(Of String)()
            Using AnswerMessageBoxes(seen, DialogResult.OK)
                DirectCast(GetField(form, "ButtonAddSubject"), Button).PerformClick()
            End Using
            ' Single with a predicate checks that the name was added once, not duplicated.
            Assert.Single(SubjectRepository.GetActiveSubjects(), Function(s) s.SubjectName = name)
            Assert.Contains(DirectCast(GetField(form, "DataGridViewSubjects"), DataGridView).Rows.Cast(Of DataGridViewRow)(),
                            Function(r) r.Cells.Cast(Of DataGridViewCell)().Any(Function(c) CStr(c.Value) = name))
        End Using
    End Sub

    <Fact>
    Public Sub ExamQuestionBlockSavedAndShownInTheBlocksGrid()
        Dim unique As String = Guid.NewGuid().ToString("N")
        ' AddSubject returns the new numeric Subject_ID that the exam row refers to.
        Dim subjectId As Integer = SubjectRepository.AddSubject("Blocks " & unique, Nothing, Nothing)
        Dim examId, templateId As Integer
        ' Exams and templates are written only with a lease, so they are put in directly.
        Using connection = OMRDatabaseManager.OpenConnection(), command = connection.CreateCommand()
            ' RETURNING hands back the generated Exam_ID through ExecuteScalar in the same
            ' statement.
            command.CommandText = "INSERT INTO Exams (Exam_UID, Subject_ID, Exam_Title, Exam_Type, Maximum_Score) VALUES ($uid, $subject, 'Blocks exam', 'Quiz', 20) RETURNING Exam_ID;"
            command.Parameters.AddWithValue("$uid", unique)
            command.Parameters.AddWithValue("$subject", subjectId)
            examId = Convert.ToInt32(command.ExecuteScalar())
            ' The command keeps its $uid parameter, so the template reuses the run's GUID as its
            ' Template_UID.
            command.CommandText = "INSERT INTO AnswerSheetTemplates (Template_UID, Template_Name, Page_Profile, Logical_Width_Mm, Logical_Height_Mm, Layout_Definition_JSON, Template_Status) VALUES ($uid, 'A4', 'A4', 210, 297, '{}', 'Ready') RETURNING Template_ID;"
            templateId = Convert.ToInt32(command.ExecuteScalar())
        End Using
        Dim versionId = ExamSheetVersionRepository.InsertVersionFromTemplate(examId, templateId, "A", "Draft", False, False)

        ' The title has surrounding spaces; the grid below shows it trimmed. The block asks for 10
        ' questions and a width of 80.
        ExamQuestionBlockRepository.InsertBlock(versionId, 1, " Part one ", "MultipleChoice", 1, 10, 4, 5, 10, 20, 80, 60, "{""shuffle"":true}")

        ' The blocks manager lists the chosen version's blocks with their values.
        Using form As New FormExamQuestionBlocksManager()
            form.Show()
            Dim versions = DirectCast(GetField(form, "ComboBoxExamSheetVersion"), ComboBox)
            ' Each combo item wraps a VersionRecord. The one with the new version id is picked by
            ' that id, not by its display text.
            versions.SelectedItem = versions.Items.Cast(Of Object)().Single(Function(item) DirectCast(GetField(item, "VersionRecord"), ExamSheetVersionRecord).ExamSheetVersionID = versionId)
            ' The version's display text begins with its subject name, here the unique "Blocks"
            ' subject.
            Assert.StartsWith("Blocks " & unique, versions.Text)
            Dim row = DirectCast(GetField(form, "DataGridViewBlocks"), DataGridView).Rows.Cast(Of DataGridViewRow)().Single()
            Assert.Equal("Part one", row.Cells("ColumnBlockTitle").Value)
            ' Values are compared as boxed objects, so the count must be an Integer 10 and the
            ' width a Double 80.
            Assert.Equal(10, row.Cells("ColumnQuestionCount").Value)
            Assert.Equal(80.0R, row.Cells("ColumnWidth").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ParserRefusesEmptyOversizedAndWrongKindInput()
        ' ThrowsAny also accepts subclasses of JsonException, so any JSON parse error on empty
        ' input passes.
        Assert.ThrowsAny(Of JsonException)(Function() AiJsonParser.Parse("", AiImportKind.TrueFalse))
        ' A VB array bound of MaxJsonBytes creates MaxJsonBytes + 1 bytes, one byte over the
        ' limit, which must be refused before parsing.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() AiJsonParser.Parse(New Byte(AiPromptTemplateService.MaxJsonBytes) {}, AiImportKind.TrueFalse))
        ' The dataType in the JSON must match the selected kind. The message names both values.
        Dim wrongKind = Assert.Throws(Of FormatException)(Function() AiJsonParser.Parse("{""schemaVersion"":1,""dataType"":""true_false"",""questions"":[]}", AiImportKind.MultipleChoice))
        Assert.Equal("JSON dataType is 'true_false'. The selected type requires 'multiple_choice'.", wrongKind.Message)
        Assert.Equal(AiImportKind.Students, AiJsonParser.Parse("{""schemaVersion"":1,""dataType"":""students"",""school"":"""",""grade"":"""",""classSection"":"""",""students"":[{""name"":""Ali""}]}", AiImportKind.Students).Kind)
        ' A fill-blank record keeps its correctAnswer as the structured question's CorrectAnswer.
        Dim blank = AiJsonParser.Parse("{""schemaVersion"":1,""dataType"":""fill_blank"",""school"":"""",""grade"":"""",""classSection"":"""",""questions"":[{""text"":""The capital was _____."",""correctAnswer"":""Diriyah"",""pairs"":[]}]}", AiImportKind.FillBlank)
        Assert.Equal("Diriyah", blank.StructuredQuestions.Single().CorrectAnswer)
    End Sub

    <Fact>
    Public Sub ValidityDatesAreCheckedOnSaveAndOnUse()
        Dim subjectUid = FirstSubjectUid()
        Dim reversed = NewQuestion(subjectUid, "Reversed dates " & Guid.NewGuid().ToString("N"))
        ' Valid From is a month after Valid Until, so the save must refuse it with the exact
        ' message below.
        reversed.ValidFrom = "2026-06-01" : reversed.ValidUntil = "2026-05-01"
        Assert.Equal("Valid From cannot be after Valid Until.", Assert.Throws(Of InvalidOperationException)(Function() QuestionBankRepository.SaveQuestion(reversed)).Message)

        Dim ranged = NewQuestion(subjectUid, "Dated " & Guid.NewGuid().ToString("N"))
        ranged.UsagePolicy = "DateRangeOnly" : ranged.ValidFrom = "2026-05-01" : ranged.ValidUntil = "2026-06-01"
        Dim id = QuestionBankRepository.SaveQuestion(ranged)
        Dim reason As String = Nothing
        ' A day before the range start is refused, and the reason is returned through the ByRef
        ' argument.
        Assert.False(QuestionBankRepository.IsQuestionAllowed(id, "", "", "", New Date(2026, 4, 30), reason))
        Assert.Equal("Question is before its allowed date range.", reason)
        ' The last day of the range is allowed, so the end date counts as inside the range.
        Assert.True(QuestionBankRepository.IsQuestionAllowed(id, "", "", "", New Date(2026, 6, 1), reason))
        ' The day after the range end is refused with the matching reason.
        Assert.False(QuestionBankRepository.IsQuestionAllowed(id, "", "", "", New Date(2026, 6, 2), reason))
        Assert.Equal("Question is after its allowed date range.", reason)
    End Sub
End Class
