' Loads questions into the question-bank editor controls, resets them for a new question, and
' reads them back into a QuestionBankRepository.QuestionEditData that is checked before it is
' returned. PrepareNewQuestion and LoadQuestionIntoEditor both fill the controls while
' _loadingEditor is set, and they set _currentQuestionId and _activeEditorTypeCode, which describe
' what the editor holds. CollectEditorData goes the other way: it commits pending grid edits,
' rebuilds options, parts and allowed periods from the grids, and throws InvalidOperationException
' at the first rule that fails. Row Tags carry per-part choice lists and period objects from
' loading through to collection, and small shared helpers turn type and difficulty codes into
' display text and read trimmed cell values.
Partial Public Class FormQuestionBankManager
    Inherits Form


    ''' <summary>
    ''' Looks up display text under the key "QuestionType." plus the trimmed code. For " Essay " the
    ''' key is "QuestionType.Essay", with fallbackName or else "Essay" as the default text. A null
    ''' or blank code skips the lookup and returns the fallback, or an empty string when that is
    ''' null too.
    ''' </summary>
    Private Shared Function TranslateQuestionTypeName(typeCode As String, fallbackName As String) As String
        Dim normalizedCode = If(typeCode, String.Empty).Trim()
        If normalizedCode.Length = 0 Then
            Return If(fallbackName, String.Empty)
        End If

        ' WordBank is matched case-insensitively and shown under the FillBlank key, not under a
        ' key of its own.
        If String.Equals(normalizedCode, "WordBank", StringComparison.OrdinalIgnoreCase) Then
            Return QbText("QuestionType.FillBlank", "Fill in the Blank (Shared Words)")
        End If

        Return QbText("QuestionType." & normalizedCode, If(fallbackName, normalizedCode))
    End Function

    Private Shared Function TranslateDifficultyName(level As Integer, fallbackName As String) As String
        ' The level is formatted with the invariant culture, so level 3 gives the key
        ' "Difficulty.3" and the fallback "3" when fallbackName is null.
        Return QbText("Difficulty." & level.ToString(Globalization.CultureInfo.InvariantCulture), If(fallbackName, level.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    Private Shared Sub ClearListViewSelection(listView As ListView)
        If listView Is Nothing Then
            Exit Sub
        End If

        ' The selected items are copied to a list first, because clearing Selected changes
        ' SelectedItems while the loop is running.
        For Each item As ListViewItem In listView.SelectedItems.Cast(Of ListViewItem)().ToList()
            item.Selected = False
        Next
    End Sub

    ''' <summary>
    ''' A missing question or a blank summary shows an em dash. The "P01:" prefix is removed only
    ''' for single-part questions, so "P01:B" with PartCount 1 becomes "B", while multi-part
    ''' summaries keep their part labels.
    ''' </summary>
    Private Shared Function FormatCorrectAnswerSummary(question As QuestionBankRepository.QuestionListItem) As String
        If question Is Nothing OrElse String.IsNullOrWhiteSpace(question.CorrectAnswerSummary) Then
            Return "—"
        End If

        Dim summary = question.CorrectAnswerSummary.Trim()
        If question.PartCount = 1 AndAlso summary.StartsWith("P01:", StringComparison.OrdinalIgnoreCase) Then
            Return summary.Substring(4)
        End If

        Return summary
    End Function

    Private Function GetSubjectName(uid As String) As String
        Dim subjectName As String = Nothing
        ' Unknown uids fall back to the uid itself, so the caller always gets some text.
        If _subjectNameByUid.TryGetValue(uid, subjectName) Then
            Return subjectName
        End If

        Return uid
    End Function

    Private Sub PrepareNewQuestion()
        ' The flag stays set for the whole reset and is cleared in Finally even if a step throws.
        ' The preview, the saved-items refresh and the status message run only after it is
        ' cleared.
        _loadingEditor = True
        Try
            ' An id of 0 marks the editor content as a question that has not been saved yet.
            _currentQuestionId = 0
            NumericBankQuestionNumber.Value = QuestionBankRepository.GetNextBankQuestionNumber()
            If ComboBoxSubject.Items.Count > 0 Then
                ComboBoxSubject.SelectedIndex = 0
            End If

            If ComboBoxQuestionType.Items.Count > 0 Then
                ComboBoxQuestionType.SelectedIndex = 0
            End If

            ' New questions start at difficulty 3 and a default score of 1.
            SelectDifficulty(3)
            NumericDefaultScore.Value = 1
            SelectTextValue(ComboBoxStatus, "Ready")
            CheckBoxQuestionDate.Checked = False
            DateTimeQuestionDate.Value = Date.Today
            TextBoxQuestionText.Clear()
            SelectTextValue(ComboBoxUsagePolicy, "AlwaysAllowed")
            CheckBoxValidFrom.Checked = False
            CheckBoxValidUntil.Checked = False
            DateTimeValidFrom.Value = Date.Today
            DateTimeValidUntil.Value = Date.Today
            TextBoxAcademicYear.Clear()
            TextBoxTermName.Clear()
            TextBoxPeriodName.Clear()
            DataGridViewAllowedPeriods.Rows.Clear()
            TextBoxNotes.Clear()
            ' Both grids are cleared before SeedDefaultsForSelectedType runs, so its "no real part
            ' rows" check passes and a blank part 1 is always seeded.
            ClearGridRows(DataGridViewOptions)
            ClearGridRows(DataGridViewParts)
            ApplyEditorDefaults()
            SeedDefaultsForSelectedType()
            ' Records which type the editor is now laid out for.
            _activeEditorTypeCode = GetSelectedLookupValue(ComboBoxQuestionType)
            ClearListViewSelection(ListViewQuestions)
        Finally
            _loadingEditor = False
        End Try

        UpdateAnswerMapTagPreview()
        RefreshSavedItems()
        TextBoxQuestionText.Focus()
        SetStatus(QbText("StatusNewQuestion", "New question."))
    End Sub

    Private Sub LoadQuestionIntoEditor(questionId As Integer)
        Dim question = QuestionBankRepository.LoadQuestion(questionId)
        ' An unknown id returns without touching the editor or the status bar.
        If question Is Nothing Then
            Return
        End If

        _loadingEditor = True
        Try
            _currentQuestionId = question.QuestionId
            ' Stored values are clamped into the NumericUpDown range, because assigning a value
            ' outside Minimum..Maximum throws. The score is clamped at both ends and the bank
            ' number only at the top.
            NumericBankQuestionNumber.Value = Math.Min(NumericBankQuestionNumber.Maximum, question.BankQuestionNumber)
            SelectSubject(question.SubjectUid)
            SelectLookup(ComboBoxQuestionType, question.QuestionTypeCode)
            SelectDifficulty(question.DifficultyLevel)
            NumericDefaultScore.Value = Math.Min(NumericDefaultScore.Maximum, Math.Max(NumericDefaultScore.Minimum, question.DefaultScore))
            SelectTextValue(ComboBoxStatus, question.QuestionStatus)
            TextBoxQuestionText.Text = question.QuestionText
            ' Each date checkbox is ticked only when the stored date string is not blank. The
            ' picker is still set either way.
            CheckBoxQuestionDate.Checked = Not String.IsNullOrWhiteSpace(question.QuestionDate)
            SetPickerDate(DateTimeQuestionDate, question.QuestionDate)
            SelectTextValue(ComboBoxUsagePolicy, question.UsagePolicy)
            CheckBoxValidFrom.Checked = Not String.IsNullOrWhiteSpace(question.ValidFrom)
            SetPickerDate(DateTimeValidFrom, question.ValidFrom)
            CheckBoxValidUntil.Checked = Not String.IsNullOrWhiteSpace(question.ValidUntil)
            SetPickerDate(DateTimeValidUntil, question.ValidUntil)
            TextBoxNotes.Text = question.Notes

            ClearGridRows(DataGridViewOptions)
            ' True/False questions always get the two fixed rows 1/T and 2/F, whatever options
            ' were stored. CollectEditorData requires exactly these rows.
            If question.QuestionTypeCode = "TrueFalse" Then
                DataGridViewOptions.Rows.Add(1, "T", "T")
                DataGridViewOptions.Rows.Add(2, "F", "F")
            Else
                For Each optionItem In question.Options
                    DataGridViewOptions.Rows.Add(optionItem.OptionNumber, optionItem.OptionCode, optionItem.OptionText)
                Next
            End If
            ' Called once the options grid is filled, before any part row is added.
            RefreshCorrectAnswerChoices()

            ClearGridRows(DataGridViewParts)
            For Each partItem In question.Parts
                Dim resolvedCorrectValue = partItem.CorrectAnswerCode
                ' When options and correct option numbers both exist, the stored code is replaced
                ' by the option codes joined with commas. For example, numbers 2 and 3 with codes
                ' B and C give "B,C". A blank stored code is resolved the same way even when there
                ' are no numbers.
                If question.Options.Count > 0 AndAlso partItem.CorrectOptionNumbers.Count > 0 Then
                    resolvedCorrectValue = String.Join(",", ResolveOptionCodes(question.Options, partItem.CorrectOptionNumbers))
                ElseIf String.IsNullOrWhiteSpace(resolvedCorrectValue) Then
                    resolvedCorrectValue = String.Join(",", ResolveOptionCodes(question.Options, partItem.CorrectOptionNumbers))
                End If

                ' For True/False, the first correct option number that matches a stored option and
                ' normalizes to a value wins. If none does, the resolved code and the answer text
                ' are normalized instead.
                If question.QuestionTypeCode = "TrueFalse" Then
                    Dim trueFalseValue As String = String.Empty
                    For Each optionNumber In partItem.CorrectOptionNumbers
                        Dim optionNumberCapture = optionNumber
                        Dim matched = question.Options.FirstOrDefault(Function(candidate) candidate.OptionNumber = optionNumberCapture)
                        If matched IsNot Nothing Then
                            trueFalseValue = NormalizeTrueFalseOptionValue(matched.OptionCode, matched.OptionText)
                            If trueFalseValue.Length > 0 Then
                                Exit For
                            End If
                        End If
                    Next

                    If trueFalseValue.Length = 0 Then
                        trueFalseValue = NormalizeTrueFalseOptionValue(resolvedCorrectValue, partItem.CorrectAnswerText)
                    End If

                    If trueFalseValue.Length = 0 Then
                        ' A part that has answer data but no recognisable T/F value stops the
                        ' whole load. The editor is left partly filled, though Finally still
                        ' clears the loading flag. A part with no answer data simply loads with an
                        ' empty value.
                        If Not String.IsNullOrWhiteSpace(resolvedCorrectValue) OrElse partItem.CorrectOptionNumbers.Count > 0 Then
                            Throw New InvalidOperationException(
                                "Cannot safely identify a legacy True/False answer. The saved question was not changed.")
                        End If
                    End If

                    resolvedCorrectValue = trueFalseValue
                End If

                Dim choiceCorrectValue As Object = Nothing
                Dim correctAnswerTextValue = partItem.CorrectAnswerText
                ' Choice-selection types put the answer in the choice column and leave the
                ' free-text answer column empty.
                If IsChoiceSelectionType(question.QuestionTypeCode) Then
                    If IsWordBankType(question.QuestionTypeCode) Then
                        ' For word-bank types only positive, distinct numbers are kept, in
                        ' ascending order, and only the smallest is shown. For example, 3, 0, 1, 3
                        ' becomes 1, 3 and the cell shows "1". When no numbers were stored, the
                        ' numbers are resolved from the code text.
                        Dim resolvedNumbers = partItem.CorrectOptionNumbers.
                            Where(Function(value) value > 0).
                            Distinct().
                            OrderBy(Function(value) value).
                            ToList()
                        If resolvedNumbers.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(resolvedCorrectValue) Then
                            resolvedNumbers = ResolveCorrectOptionNumbers(question.Options, resolvedCorrectValue)
                        End If

                        If resolvedNumbers.Count > 0 Then
                            Dim primaryNumber = resolvedNumbers(0)
                            choiceCorrectValue = primaryNumber.ToString(Globalization.CultureInfo.InvariantCulture)
                        Else
                            choiceCorrectValue = Nothing
                        End If
                    Else
                        choiceCorrectValue = resolvedCorrectValue
                    End If
                    correctAnswerTextValue = String.Empty
                End If

                ' The cells are added in column order: part number, part text, choice value,
                ' answer text, score. A missing score becomes an empty cell.
                Dim rowIndex = DataGridViewParts.Rows.Add(
                    partItem.PartNumber,
                    partItem.PartText,
                    choiceCorrectValue,
                    correctAnswerTextValue,
                    If(partItem.ScoreValue.HasValue, partItem.ScoreValue.Value.ToString(Globalization.CultureInfo.InvariantCulture), ""))

                If question.QuestionTypeCode = "MultipleChoice" AndAlso partItem.ChoiceOptions.Count > 0 Then
                    ' Per-part choice lists for MultipleChoice are kept in the row Tag.
                    ' CollectEditorData reads them back from there.
                    DataGridViewParts.Rows(rowIndex).Tag = partItem.ChoiceOptions
                End If
            Next
            ' The layout is applied after all rows exist, and then the loaded type is recorded as
            ' the active one.
            ApplyQuestionTypeLayout()
            _activeEditorTypeCode = question.QuestionTypeCode

            DataGridViewAllowedPeriods.Rows.Clear()
            For Each periodItem In question.AllowedPeriods
                Dim rowIndex As Integer = DataGridViewAllowedPeriods.Rows.Add(periodItem.AcademicYear, periodItem.TermName, periodItem.PeriodName)
                ' The loaded period object is kept in the row Tag next to its display cells.
                DataGridViewAllowedPeriods.Rows(rowIndex).Tag = periodItem
            Next
        Finally
            _loadingEditor = False
        End Try

        UpdateAnswerMapTagPreview()
        RefreshSavedItems()
        SetStatus(String.Format(QbText("StatusQuestionLoaded", "Question {0} loaded."), question.BankQuestionNumber))
    End Sub

    Private Sub SeedDefaultsForSelectedType()
        ' Does nothing when the parts grid already holds any row besides the new-row placeholder,
        ' so existing parts are never overwritten.
        If DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Not r.IsNewRow) Then
            Exit Sub
        End If

        ApplyQuestionTypeLayout()
        RefreshCorrectAnswerChoices()

        ' The seeded part is number 1, with no answer and the current default score as invariant
        ' text.
        DataGridViewParts.Rows.Add(1, "", Nothing, "", NumericDefaultScore.Value.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Function CollectEditorData() As QuestionBankRepository.QuestionEditData
        ' Pending cell edits are committed first. Otherwise a value still being typed would be
        ' missed when the cells are read.
        CommitGridEdits()

        Dim typeItem = TryCast(ComboBoxQuestionType.SelectedItem, QuestionBankRepository.LookupItem)
        If typeItem Is Nothing Then
            Throw New InvalidOperationException(QbText("ErrorSelectQuestionType", "Select a question type first."))
        End If
        Dim supportsOptions = typeItem.SupportsOptions

        ' Dates are stored as invariant yyyy-MM-dd text, or as an empty string when their checkbox
        ' is clear. The question text and notes are trimmed.
        Dim question As New QuestionBankRepository.QuestionEditData With {
            .QuestionId = _currentQuestionId,
            .BankQuestionNumber = Decimal.ToInt32(NumericBankQuestionNumber.Value),
            .SubjectUid = GetSelectedSubjectUid(ComboBoxSubject),
            .QuestionTypeCode = GetSelectedLookupValue(ComboBoxQuestionType),
            .QuestionText = TextBoxQuestionText.Text.Trim(),
            .DifficultyLevel = GetSelectedDifficultyLevel(),
            .DefaultScore = NumericDefaultScore.Value,
            .QuestionDate = If(CheckBoxQuestionDate.Checked, DateTimeQuestionDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), ""),
            .ValidFrom = If(CheckBoxValidFrom.Checked, DateTimeValidFrom.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), ""),
            .ValidUntil = If(CheckBoxValidUntil.Checked, DateTimeValidUntil.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), ""),
            .UsagePolicy = GetSelectedTextValue(ComboBoxUsagePolicy),
            .QuestionStatus = GetSelectedTextValue(ComboBoxStatus),
            .Notes = TextBoxNotes.Text.Trim()
        }

        ' Options are collected only when the type supports options. The same flag later requires at
        ' least two options and a correct option for every part.
        If supportsOptions Then
            ' True/False accepts only exactly two rows, numbered 1 with code T and 2 with code F.
            ' Any other set of rows is rejected with the at-least-two-options message. The options
            ' saved are always the fixed T/F pair.
            If question.QuestionTypeCode = "TrueFalse" Then
                Dim activeOptionRows = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)().
                    Where(Function(row) Not row.IsNewRow).
                    ToList()

                Dim hasCanonicalRows =
                    activeOptionRows.Count = 2 AndAlso
                    activeOptionRows.Any(Function(row) CellText(row, "OptionNumber") = "1" AndAlso CellText(row, "OptionCode") = "T") AndAlso
                    activeOptionRows.Any(Function(row) CellText(row, "OptionNumber") = "2" AndAlso CellText(row, "OptionCode") = "F")

                If Not hasCanonicalRows Then
                    Throw New InvalidOperationException(QbText("ErrorAtLeastTwoOptions", "This question type requires at least two options."))
                End If

                question.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 1, .OptionCode = "T", .OptionText = "T"})
                question.Options.Add(New QuestionBankRepository.QuestionOptionData With {.OptionNumber = 2, .OptionCode = "F", .OptionText = "F"})
            Else
                For Each optionRow As DataGridViewRow In DataGridViewOptions.Rows
                    If optionRow.IsNewRow Then
                        Continue For
                    End If

                    Dim optionNumberText = CellText(optionRow, "OptionNumber")
                    Dim optionCodeText = CellText(optionRow, "OptionCode")
                    Dim optionText = CellText(optionRow, "OptionText")
                    ' Option rows whose number, code and text are all blank are skipped and not
                    ' reported as errors.
                    If String.IsNullOrWhiteSpace(optionNumberText) AndAlso String.IsNullOrWhiteSpace(optionCodeText) AndAlso String.IsNullOrWhiteSpace(optionText) Then
                        Continue For
                    End If

                    Dim optionNumber As Integer
                    ' The option number must parse as an invariant integer greater than zero.
                    ' Duplicate numbers are not checked here.
                    If Not Integer.TryParse(optionNumberText, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, optionNumber) OrElse optionNumber <= 0 Then
                        Throw New InvalidOperationException(QbText("ErrorInvalidOptionNumber", "An option number is invalid."))
                    End If

                    ' Word-bank options with a blank code get an internal code built from their
                    ' number.
                    If IsWordBankType(typeItem.Value) AndAlso String.IsNullOrWhiteSpace(optionCodeText) Then
                        optionCodeText = BuildWordBankInternalCode(optionNumber)
                    End If

                    question.Options.Add(New QuestionBankRepository.QuestionOptionData With {
                        .OptionNumber = optionNumber,
                        .OptionCode = optionCodeText,
                        .OptionText = optionText
                    })
                Next
            End If
        End If

        For Each partRow As DataGridViewRow In DataGridViewParts.Rows
            If partRow.IsNewRow Then
                Continue For
            End If

            Dim partNumberText = CellText(partRow, "PartNumber")
            Dim partText = CellText(partRow, "PartText")
            Dim correctText = GetEditorCorrectAnswer(partRow, typeItem.Value)
            Dim scoreText = CellText(partRow, "PartScore")
            ' A part row is skipped only when its number, text and correct answer are all blank. A
            ' score on its own does not keep it.
            If String.IsNullOrWhiteSpace(partNumberText) AndAlso String.IsNullOrWhiteSpace(partText) AndAlso
               String.IsNullOrWhiteSpace(correctText) Then
                Continue For
            End If

            Dim partNumber As Integer
            If Not Integer.TryParse(partNumberText, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, partNumber) OrElse partNumber <= 0 Then
                Throw New InvalidOperationException(QbText("ErrorInvalidPartNumber", "A part number is invalid."))
            End If

            Dim correctOptionNumbers As New List(Of Integer)
            ' Correct option numbers are resolved only for types that use option answers. For
            ' other types the list stays empty.
            If UsesOptionAnswerResolution(typeItem.Value) Then
                correctOptionNumbers = ResolveCorrectOptionNumbers(question.Options, correctText)
            End If

            Dim partCode = correctText
            Dim partText_Answer = correctText
            ' When options resolve, the code becomes the joined option codes and the answer text
            ' becomes the option texts joined with " | ". For example, numbers 1 and 3 with codes
            ' A and C and texts "x" and "z" give "A,C" and "x | z". Otherwise both keep the raw
            ' correct text.
            If question.Options.Count > 0 AndAlso correctOptionNumbers.Count > 0 Then
                partCode = String.Join(",", ResolveOptionCodes(question.Options, correctOptionNumbers))
                partText_Answer = String.Join(" | ", ResolveOptionTexts(question.Options, correctOptionNumbers))
            End If
            If question.QuestionTypeCode = "Essay" Then
                Dim score = ParseNullableDecimal(scoreText)
                ' Each essay part needs a whole-number score from 1 to 1000. A blank score, 2.5 or
                ' 0 is rejected.
                If Not score.HasValue OrElse score.Value <> Decimal.Truncate(score.Value) OrElse score.Value < 1 OrElse score.Value > 1000 Then
                    Throw New InvalidOperationException("Essay part scores must be whole numbers from 1 to 1000.")
                End If
            End If
            Dim part As New QuestionBankRepository.QuestionPartData With {
                .PartNumber = partNumber,
                .PartText = partText,
                .CorrectAnswerCode = partCode,
                .CorrectAnswerText = partText_Answer,
                .CorrectText = partCode,
                .ScoreValue = ParseNullableDecimal(scoreText)
            }
            For Each optionRow In correctOptionNumbers
                part.CorrectOptionNumbers.Add(optionRow)
            Next
            If question.QuestionTypeCode = "MultipleChoice" Then
                ' For MultipleChoice, the part's own choice list from the row Tag is copied into
                ' new objects. The answer text is then rebuilt from those per-part choices rather
                ' than from the question options.
                Dim rowChoices = TryCast(partRow.Tag, List(Of QuestionBankRepository.QuestionOptionData))
                If rowChoices IsNot Nothing AndAlso rowChoices.Count > 0 Then
                    part.ChoiceOptions = rowChoices.Select(
                        Function(opt) New QuestionBankRepository.QuestionOptionData With {
                            .OptionNumber = opt.OptionNumber,
                            .OptionCode = opt.OptionCode,
                            .OptionText = opt.OptionText
                        }).ToList()
                    partText_Answer = String.Join(" | ", ResolveOptionTexts(part.ChoiceOptions, correctOptionNumbers))
                    part.CorrectAnswerText = partText_Answer
                End If
            End If
            question.Parts.Add(part)
        Next

        ' Essays also need a whole-number default score and at least one collected part.
        If question.QuestionTypeCode = "Essay" Then
            If question.DefaultScore <> Decimal.Truncate(question.DefaultScore) Then
                Throw New InvalidOperationException("Essay default score must be a whole number.")
            End If
            If question.Parts.Count = 0 Then
                Throw New InvalidOperationException("Add at least one essay prompt before saving.")
            End If
        End If

        ' The option count is checked only after all parts are built, so part errors are reported
        ' first.
        If supportsOptions AndAlso question.Options.Count < 2 Then
            Throw New InvalidOperationException(QbText("ErrorAtLeastTwoOptions", "This question type requires at least two options."))
        End If

        If supportsOptions Then
            ' Every part of an option-based type must have resolved to at least one correct option
            ' number.
            For Each partItem In question.Parts
                If partItem.CorrectOptionNumbers.Count = 0 Then
                    Throw New InvalidOperationException(String.Format(QbText("ErrorSelectCorrectAnswer", "Select the correct answer for part {0}."), partItem.PartNumber))
                End If
            Next
        End If

        For Each periodRow As DataGridViewRow In DataGridViewAllowedPeriods.Rows
            If periodRow.IsNewRow Then
                Continue For
            End If

            Dim academicYear = CellText(periodRow, "AcademicYear")
            Dim termName = CellText(periodRow, "TermName")
            Dim periodName = CellText(periodRow, "PeriodName")
            ' Period rows without an academic year are skipped even if they have a term or period
            ' name.
            If String.IsNullOrWhiteSpace(academicYear) Then
                Continue For
            End If

            question.AllowedPeriods.Add(New QuestionBankRepository.AllowedPeriodData With {
                .AcademicYear = academicYear,
                .TermName = termName,
                .PeriodName = periodName
            })
        Next

        ' These two policies need at least one allowed period. The other policies accept an empty
        ' list.
        If question.UsagePolicy = "AllowedPeriodsOnly" OrElse question.UsagePolicy = "PeriodAndDateRange" Then
            If question.AllowedPeriods.Count = 0 Then
                Throw New InvalidOperationException(QbText("ErrorAddAllowedPeriod", "Add at least one allowed period for the question."))
            End If
        End If

        Return question
    End Function

    Private Sub CommitGridEdits()
        ' Each grid ends its current edit, and Validate then runs validation on the control that
        ' has focus, so typed values reach the cells before they are read.
        DataGridViewOptions.EndEdit()
        DataGridViewParts.EndEdit()
        DataGridViewAllowedPeriods.EndEdit()
        Validate()
    End Sub

    Private Shared Function CellText(row As DataGridViewRow, columnName As String) As String
        Dim valueObject = row.Cells(columnName).Value
        ' Null and DBNull both read as an empty string. Any other value is converted with the
        ' invariant culture and trimmed, so a value of 5 reads as "5".
        If valueObject Is Nothing OrElse valueObject Is DBNull.Value Then
            Return ""
        End If

        Return Convert.ToString(valueObject, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

End Class
