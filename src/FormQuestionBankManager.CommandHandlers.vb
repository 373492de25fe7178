' Handles the question bank window's commands: deleting questions, switching question type,
' editing the answer grids and listing allowed periods. A type change rebuilds the Options and
' Parts grids and reapplies the layout, with the shared _loadingEditor flag set, so the
' grid-change handlers skip work while rows are cleared and reseeded. The correct-answer dropdown
' in the Parts grid is built from the Options grid, so every option edit, add or removal calls
' RefreshCorrectAnswerChoices before UpdateAnswerMapTagPreview. Deletes and filter changes end in
' RefreshQuestionList, whose argument is the question id to keep current, or 0.
Imports System.ComponentModel
Imports System.Globalization

Partial Public Class FormQuestionBankManager
    Inherits Form




    ''' <summary>
    ''' A value of zero or less means no stored question is in the editor, so nothing is deleted and
    ''' no prompt is shown.
    ''' </summary>
    Private Sub ButtonDeleteQuestion_Click(sender As Object, e As EventArgs)
        If _currentQuestionId <= 0 Then
            Return
        End If

        ' Button2 is the default, so pressing Enter answers No; any answer other than Yes leaves
        ' the question untouched.
        If MessageBox.Show(
            QbText("ConfirmDeleteQuestion", "Do you want to delete this question?") & Environment.NewLine &
            QbText("ConfirmDeleteUsedQuestion", "If it has been used in an exam, it will be archived instead of deleting its usage history."),
            QbText("DeleteQuestionTitle", "Delete Question"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            ' The editor is reset and the list reloaded with 0 because the deleted id no longer
            ' has a row to return to. Any failure in these steps is shown in a dialog, and the
            ' editor keeps its contents.
            QuestionBankRepository.DeleteOrArchiveQuestion(_currentQuestionId)
            PrepareNewQuestion()
            RefreshQuestionList(0)
            SetStatus(QbText("StatusQuestionDeleted", "Question deleted/archived."))
        Catch ex As Exception
            MessageBox.Show(ex.Message, QbText("DeleteQuestionErrorTitle", "Delete Question"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub ButtonDeleteAllQuestions_Click(sender As Object, e As EventArgs)
        Try
            ' The active count is read first so an empty bank ends with a status message and no
            ' confirmation dialog; a count of zero or less takes that path.
            Dim total As Long = OMRBulkDataCleanup.CountItems(OMRBulkDataCleanup.DataArea.QuestionBank)
            If total <= 0 Then
                SetStatus(QbText("BulkNoQuestions", "There are no active questions to delete."))
                Return
            End If
            Dim prompt As String =
                String.Format(QbText("BulkDeleteQuestionsConfirm",
                                     "Remove all {0} active questions from the bank? Questions used by exams will be archived. A full database backup will be saved first."),
                              total)
            If MessageBox.Show(Me, prompt, QbText("BulkDeleteQuestionsTitle", "Delete All Questions"),
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
            ' The receipt's Count and BackupPath feed the completion message. An exception from
            ' either the count or the cleanup goes to the error dialog, and the editor and list
            ' are then left as they were.
            Dim receipt As OMRBulkDataCleanup.CleanupReceipt =
                OMRBulkDataCleanup.Execute(OMRBulkDataCleanup.DataArea.QuestionBank)
            PrepareNewQuestion()
            RefreshQuestionList(0)
            Dim doneMessage As String =
                String.Format(QbText("BulkQuestionsDone", "Removed {0} questions. Backup: {1}"),
                              receipt.Count, receipt.BackupPath)
            SetStatus(doneMessage)
            MessageBox.Show(Me, doneMessage, QbText("BulkDeleteQuestionsTitle", "Delete All Questions"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, QbText("BulkDeleteQuestionsTitle", "Delete All Questions"),
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The current id is passed so the list reloads without dropping the question being edited.
    ''' </summary>
    Private Sub ButtonRefresh_Click(sender As Object, e As EventArgs)
        RefreshQuestionList(_currentQuestionId)
    End Sub

    Private Sub ButtonCloseWindow_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Subjects added, renamed or deactivated there are reloaded into both subject lists, and the
    ''' editor keeps its subject while it is still active.
    ''' </summary>
    Private Sub ButtonSubjectsManager_Click(sender As Object, e As EventArgs)
        Using subjectsForm As New FormSubjectsManager()
            subjectsForm.ShowDialog(Me)
        End Using
        ' The selected subject must be captured before LoadSubjects refills the combo box, because
        ' the reload replaces the items the old selection pointed to.
        Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        LoadSubjects()
        SelectSubject(subjectUid)
        RefreshQuestionList(_currentQuestionId)
    End Sub

    Private Sub ButtonExamQuestionBlocks_Click(sender As Object, e As EventArgs)
        Using blocksForm As New FormExamQuestionBlocksManager()
            blocksForm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Each filter combo goes back to its first entry, but only when it has items, since setting
    ''' SelectedIndex to 0 on an empty list throws.
    ''' </summary>
    Private Sub ButtonClearSearch_Click(sender As Object, e As EventArgs)
        TextBoxSearch.Clear()

        If ComboBoxSearchSubject.Items.Count > 0 Then
            ComboBoxSearchSubject.SelectedIndex = 0
        End If

        If ComboBoxSearchType.Items.Count > 0 Then
            ComboBoxSearchType.SelectedIndex = 0
        End If

        If ComboBoxSearchDifficulty.Items.Count > 0 Then
            ComboBoxSearchDifficulty.SelectedIndex = 0
        End If

        RefreshQuestionList(0)
    End Sub

    ''' <summary>
    ''' The handle check skips refreshes fired while the form is still being built, and
    ''' _loadingQuestionList stops a refresh from re-entering while the list is being filled. Errors
    ''' go only to the status text, not to a dialog.
    ''' </summary>
    Private Sub SearchFilterChanged(sender As Object, e As EventArgs)
        If Not IsHandleCreated OrElse _loadingQuestionList Then
            Return
        End If

        Try
            RefreshQuestionList(0)
        Catch ex As Exception
            SetStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Selection changes raised while the list is being filled are ignored, as are rows without a
    ''' Tag, which holds the question id.
    ''' </summary>
    Private Sub ListViewQuestions_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _loadingQuestionList OrElse ListViewQuestions.SelectedItems.Count = 0 Then
            Return
        End If

        Dim item = ListViewQuestions.SelectedItems(0)

        If item.Tag Is Nothing Then
            Return
        End If

        Try
            Dim questionId As Integer = CInt(Convert.ToInt32(item.Tag, CultureInfo.InvariantCulture))

            ' Reselecting the question already in the editor does not reload it, so unsaved edits
            ' stay.
            If questionId <> _currentQuestionId Then
                LoadQuestionIntoEditor(questionId)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, QbText("ErrorQuestionBankTitle", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Reentrant calls, raised while the editor itself sets the type during a load, return at once.
    ''' </summary>
    Private Sub ComboBoxQuestionType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _loadingEditor Then
            Return
        End If

        ' Commits any pending cell edit before the grids are cleared.
        DataGridViewOptions.EndEdit()

        ' While the flag is set, AnswersGridChanged, AnswersRowsChanged and AnswerMapSourceChanged
        ' return early, so clearing and reseeding rows does not trigger a refresh per row. Finally
        ' clears the flag even if a step throws.
        _loadingEditor = True

        Try
            ClearGridRows(DataGridViewOptions)
            ClearGridRows(DataGridViewParts)

            ApplyQuestionTypeLayout()
            SeedDefaultsForSelectedType()
            RestoreTextAndOptionsForSelectedType()
            _activeEditorTypeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        Finally
            _loadingEditor = False
        End Try


        ' The preview and saved items are refreshed once, after the flag is cleared and the new
        ' type's rows are in place.
        UpdateAnswerMapTagPreview()
        RefreshSavedItems()
        SetStatus(QbText("StatusQuestionTypeChanged", "Question type changed. Enter this type's answers, then save the question."))
    End Sub


    ''' <summary>
    ''' Nothing is done until the answers layout panel exists and the selected item is a LookupItem.
    ''' The Options rows of _answersRoot (rows 0 and 1) collapse to zero height when the type has no
    ''' options, while the Parts rows (2 and 3) always keep their height.
    ''' </summary>
    Private Sub ApplyQuestionTypeLayout()
        If _answersRoot Is Nothing OrElse ComboBoxQuestionType.SelectedItem Is Nothing Then
            Return
        End If

        Dim selected As QuestionBankRepository.LookupItem = TryCast(ComboBoxQuestionType.SelectedItem, QuestionBankRepository.LookupItem)
        If selected Is Nothing Then
            Return
        End If
        Dim hasOptions As Boolean = selected.SupportsOptions
        ' True/false answers are fixed to the T and F rows, so the Options grid becomes read-only
        ' and rows cannot be added or deleted.
        Dim trueFalse As Boolean = selected.Value = "TrueFalse"

        DataGridViewOptions.ReadOnly = trueFalse
        DataGridViewOptions.AllowUserToAddRows = Not trueFalse
        DataGridViewOptions.AllowUserToDeleteRows = Not trueFalse
        ButtonAddOption.Enabled = hasOptions
        ButtonRemoveOption.Enabled = hasOptions
        ButtonEditPartChoices.Visible = selected.Value = "MultipleChoice"
        Dim choiceSelection As Boolean = IsChoiceSelectionType(selected.Value)
        Dim wordBankSelection As Boolean = IsWordBankType(selected.Value)

        ' Essay scores are whole numbers of at least 1: 2.75 becomes 2, and 0.5 truncates to 0 and
        ' is raised to 1. Other types allow two decimals in steps of 0.25.
        If selected.Value = "Essay" Then
            NumericDefaultScore.Value = Decimal.Truncate(NumericDefaultScore.Value)

            If NumericDefaultScore.Value < 1 Then
                NumericDefaultScore.Value = 1
            End If

            NumericDefaultScore.DecimalPlaces = 0
            NumericDefaultScore.Increment = 1
        Else
            NumericDefaultScore.DecimalPlaces = 2
            NumericDefaultScore.Increment = 0.25D
        End If

        If _optionsSectionHeader IsNot Nothing Then
            _optionsSectionHeader.Visible = hasOptions
        End If
        DataGridViewOptions.Visible = hasOptions
        _answersRoot.RowStyles(0).Height = If(hasOptions, 36, 0)
        _answersRoot.RowStyles(1).Height = If(hasOptions, 145, 0)

        If _partsSectionHeader IsNot Nothing Then
            _partsSectionHeader.Visible = True
            SetSectionHeaderText(_partsSectionHeader,
                If(choiceSelection,
                   QbText("PartsChooseCorrectHeader", "Parts - choose the correct answer from the entered options"),
                   QbText("PartsEnterCorrectTextHeader", "Parts - enter the correct answer text")))
        End If
        DataGridViewParts.Visible = True
        _answersRoot.RowStyles(2).Height = 36
        _answersRoot.RowStyles(3).Height = 205

        Dim optionCodeColumn As DataGridViewColumn = DataGridViewOptions.Columns("OptionCode")
        If optionCodeColumn IsNot Nothing Then
            optionCodeColumn.Visible = hasOptions
            optionCodeColumn.ReadOnly = trueFalse
        End If

        ' Choice types pick the answer from a dropdown and all other types type it as text, so
        ' exactly one of the two columns is visible. Word bank entries get a wider dropdown for
        ' longer option text.
        Dim correctChoiceColumn As DataGridViewColumn = DataGridViewParts.Columns("CorrectAnswerChoice")
        Dim correctTextColumn As DataGridViewColumn = DataGridViewParts.Columns("CorrectAnswerText")
        If correctChoiceColumn IsNot Nothing Then
            correctChoiceColumn.Visible = choiceSelection
            correctChoiceColumn.Width = If(wordBankSelection, 300, 175)
        End If
        If correctTextColumn IsNot Nothing Then
            correctTextColumn.Visible = Not choiceSelection
            ' Multiple response is not a choice type, so several codes such as A,C go into the
            ' text column.
            If selected.Value = "MultipleResponse" Then
                correctTextColumn.HeaderText = QbText("MultipleResponseCorrectHeader", "Correct answers - e.g. A,C")
            Else
                correctTextColumn.HeaderText = QbText("ColumnCorrectAnswerText", "Correct Answer Text")
            End If
        End If

        ' The Parts text header and the Options section title are chosen per type. The Essay
        ' branch sets only the Parts headers and leaves the Options title as it was.
        If selected.Value = "Matching" Then
            DataGridViewParts.Columns("PartText").HeaderText = QbText("MatchingPartTextHeader", "Left item")
            SetSectionHeaderText(_optionsSectionHeader, QbText("MatchingOptionsTitle", "Right-column items"))
        ElseIf wordBankSelection Then
            DataGridViewParts.Columns("PartText").HeaderText = QbText("DefaultPartTextHeader", "Part text")
            SetSectionHeaderText(_optionsSectionHeader, TranslateQuestionTypeName(selected.Value, selected.Display))
        ElseIf selected.Value = "Essay" Then
            DataGridViewParts.Columns("PartText").HeaderText = QbText("EssayPartTextHeader", "Essay prompt")

            If correctTextColumn IsNot Nothing Then
                correctTextColumn.HeaderText =
                    QbText("EssayModelAnswerHeader", "Model answer (optional)")
            End If
        ElseIf selected.Value = "FillBlank" Then
            DataGridViewParts.Columns("PartText").HeaderText = QbText("FillBlankPartTextHeader", "Blank position/text")
            SetSectionHeaderText(_optionsSectionHeader, QbText("FillBlankOptionsTitle", "Word bank - optional"))
        Else
            DataGridViewParts.Columns("PartText").HeaderText = QbText("DefaultPartTextHeader", "Part text")
            SetSectionHeaderText(_optionsSectionHeader, QbText("DefaultOptionsTitle", "Answers - enter the text of each answer"))
        End If

        ' The dropdown list is rebuilt after the column changes so it matches the new type.
        RefreshCorrectAnswerChoices()
        _answersRoot.PerformLayout()
        UpdateAnswerMapTagPreview()
    End Sub


    ''' <summary>
    ''' Only the first Label child of the header panel is changed. A null header or one without a
    ''' label is left as it is.
    ''' </summary>
    Private Shared Sub SetSectionHeaderText(header As Control, textValue As String)
        If header Is Nothing Then
            Return
        End If

        For Each child As Control In header.Controls
            Dim headerLabel As Label = TryCast(child, Label)
            If headerLabel IsNot Nothing Then
                headerLabel.Text = textValue
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Trims the type code and treats Nothing as empty. FillBlank and MultipleResponse are not in
    ''' this set.
    ''' </summary>
    Private Shared Function IsVisibleQuestionBankType(typeCode As String) As Boolean
        Select Case (If(typeCode, String.Empty)).Trim()
            Case "TrueFalse", "MultipleChoice", "Matching", "WordBank", "Essay"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' These types choose their correct answer from the Options rows through the dropdown.
    ''' MultipleResponse is left out because its answer is a list of codes typed as text.
    ''' </summary>
    Private Shared Function IsChoiceSelectionType(typeCode As String) As Boolean
        Select Case (If(typeCode, String.Empty)).Trim()
            Case "TrueFalse", "MultipleChoice", "Matching", "WordBank"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same as the choice set plus MultipleResponse: the stored answers of all these types refer to
    ''' option rows.
    ''' </summary>
    Private Shared Function UsesOptionAnswerResolution(typeCode As String) As Boolean
        Select Case (If(typeCode, String.Empty)).Trim()
            Case "TrueFalse", "MultipleChoice", "MultipleResponse", "Matching", "WordBank"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Unlike the Select Case checks above, this comparison ignores case.
    ''' </summary>
    Private Shared Function IsWordBankType(typeCode As String) As Boolean
        Return String.Equals((If(typeCode, String.Empty)).Trim(), "WordBank", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The code is the option number as invariant text, with a minimum of 1: 0 gives "1", 3 gives
    ''' "3".
    ''' </summary>
    Private Shared Function BuildWordBankInternalCode(optionNumber As Integer) As String
        Return Math.Max(1, optionNumber).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns early if the Parts grid has no CorrectAnswerChoice column. Choices come from the
    ''' Options rows, with the fixed T and F added first for true/false.
    ''' </summary>
    Private Sub RefreshCorrectAnswerChoices()
        If DataGridViewParts.Columns.Count = 0 OrElse Not DataGridViewParts.Columns.Contains("CorrectAnswerChoice") Then
            Return
        End If

        Dim selectedLookup As QuestionBankRepository.LookupItem = TryCast(ComboBoxQuestionType.SelectedItem, QuestionBankRepository.LookupItem)
        Dim wordBankSelection As Boolean = (selectedLookup IsNot Nothing AndAlso IsWordBankType(selectedLookup.Value))

        Dim choices As New List(Of CorrectAnswerChoiceItem)()

        If selectedLookup IsNot Nothing AndAlso selectedLookup.Value = "TrueFalse" Then
            choices.Add(New CorrectAnswerChoiceItem() With {.Value = "T", .Code = "T", .AnswerText = "T"})
            choices.Add(New CorrectAnswerChoiceItem() With {.Value = "F", .Code = "F", .AnswerText = "F"})
        End If

        For Each [option] As DataGridViewRow In DataGridViewOptions.Rows
            If [option].IsNewRow Then
                Continue For
            End If
            ' An empty option code falls back to the number, and rows that still have no number or
            ' code are skipped.
            Dim optionNumber As String = CellText([option], "OptionNumber")
            Dim optionCode As String = CellText([option], "OptionCode")
            If String.IsNullOrWhiteSpace(optionCode) Then
                optionCode = optionNumber
            End If

            If String.IsNullOrWhiteSpace(optionNumber) OrElse String.IsNullOrWhiteSpace(optionCode) Then
                Continue For
            End If

            ' Word bank answers store the option number and other types store the option code.
            ' Duplicate values are dropped, so true/false option rows coded T and F do not repeat
            ' the fixed entries.
            Dim dataValue As String = If(wordBankSelection, optionNumber, optionCode)
            If choices.Any(Function(item) item.Value = dataValue) Then
                Continue For
            End If

            choices.Add(New CorrectAnswerChoiceItem() With {
                .Value = dataValue,
                .Code = optionCode,
                .AnswerText = CellText([option], "OptionText")
            })
        Next

        Dim correctColumn As DataGridViewComboBoxColumn = TryCast(DataGridViewParts.Columns("CorrectAnswerChoice"), DataGridViewComboBoxColumn)
        If correctColumn Is Nothing Then
            Return
        End If

        ' Each row's current choice is saved by row index before the DataSource is replaced,
        ' because rebinding the column can leave old cell values outside the list.
        Dim selectedByRow As New Dictionary(Of Integer, String)()
        For Each part As DataGridViewRow In DataGridViewParts.Rows
            If part.IsNewRow Then
                Continue For
            End If

            selectedByRow(part.Index) = CellText(part, "CorrectAnswerChoice")
        Next

        ' The source is cleared before DisplayMember and ValueMember are set, so the members are
        ' not applied to the old list.
        correctColumn.DataSource = Nothing
        correctColumn.DisplayMember = "Display"
        correctColumn.ValueMember = "Value"
        correctColumn.DataSource = choices

        Dim validValues As List(Of String) = choices.Select(Function(item) item.Value).ToList()

        For Each part As DataGridViewRow In DataGridViewParts.Rows
            If part.IsNewRow Then
                Continue For
            End If

            Dim cell As DataGridViewComboBoxCell = TryCast(part.Cells("CorrectAnswerChoice"), DataGridViewComboBoxCell)
            If cell Is Nothing Then
                Continue For
            End If

            Dim previousValue As String = String.Empty

            If selectedByRow.ContainsKey(part.Index) Then
                previousValue = selectedByRow(part.Index)
            End If
            ' A word bank value saved as an option code is mapped to that option's number. For
            ' example, if option 2 has code "B", a stored "B" becomes "2".
            If wordBankSelection AndAlso Not String.IsNullOrWhiteSpace(previousValue) AndAlso Not validValues.Contains(previousValue) Then
                Dim legacyChoice As CorrectAnswerChoiceItem = choices.FirstOrDefault(Function(item) item.Code = previousValue)
                If legacyChoice IsNot Nothing Then
                    previousValue = legacyChoice.Value
                End If
            End If

            ' Values no longer in the list are cleared, for example after their option row was
            ' deleted.
            If String.IsNullOrWhiteSpace(previousValue) OrElse Not validValues.Contains(previousValue) Then
                cell.Value = Nothing
            Else
                cell.Value = previousValue
            End If
        Next
        RefreshPartSpecificChoiceLabels()
    End Sub

    Private Sub ButtonAddOption_Click(sender As Object, e As EventArgs)
        ' For true/false, the first click adds a missing T at the top as option 1, a later click
        ' adds F as option 2, and once both exist the click does nothing.
        If GetSelectedLookupValue(ComboBoxQuestionType) = "TrueFalse" Then
            Dim trueExists As Boolean = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)() _
            .Any(Function(r) Not r.IsNewRow AndAlso CellText(r, "OptionCode") = "T")

            Dim falseExists As Boolean = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)() _
            .Any(Function(r) Not r.IsNewRow AndAlso CellText(r, "OptionCode") = "F")

            If Not trueExists Then
                DataGridViewOptions.Rows.Insert(0, 1, "T", "T")
            ElseIf Not falseExists Then
                DataGridViewOptions.Rows.Add(2, "F", "F")
            Else
                Return
            End If

            RefreshCorrectAnswerChoices()
            UpdateAnswerMapTagPreview()
            Return
        End If
        ' The next number is one above the largest numeric option number, starting at 1. Numbers
        ' 1, 2 and 5 give 6, and non-numeric cells are ignored.
        Dim nextNumber As Integer = 1

        For Each [option] As DataGridViewRow In DataGridViewOptions.Rows
            Dim existingNumber As Integer
            If Not [option].IsNewRow AndAlso Integer.TryParse(CellText([option], "OptionNumber"), existingNumber) Then
                nextNumber = Math.Max(nextNumber, existingNumber + 1)
            End If
        Next

        Dim selectedLookup As QuestionBankRepository.LookupItem =
            TryCast(ComboBoxQuestionType.SelectedItem, QuestionBankRepository.LookupItem)
        ' Only word bank options get a code, equal to their number. Other types get an empty code,
        ' which RefreshCorrectAnswerChoices replaces with the number.
        Dim optionCode As String = String.Empty
        If selectedLookup IsNot Nothing AndAlso IsWordBankType(selectedLookup.Value) Then
            optionCode = BuildWordBankInternalCode(nextNumber)
        End If

        DataGridViewOptions.Rows.Add(nextNumber, optionCode, "")
        RefreshCorrectAnswerChoices()
    End Sub


    Private Sub ButtonRemoveOption_Click(sender As Object, e As EventArgs)
        RemoveCurrentGridRow(DataGridViewOptions)
        RefreshCorrectAnswerChoices()
        UpdateAnswerMapTagPreview()
    End Sub


    ''' <summary>
    ''' Parts are numbered like options: one above the largest numeric part number, or 1 in an empty
    ''' grid.
    ''' </summary>
    Private Sub ButtonAddPart_Click(sender As Object, e As EventArgs)
        Dim nextNumber As Integer = 1

        For Each part As DataGridViewRow In DataGridViewParts.Rows
            Dim existingNumber As Integer

            If Not part.IsNewRow AndAlso Integer.TryParse(CellText(part, "PartNumber"), existingNumber) Then
                nextNumber = Math.Max(nextNumber, existingNumber + 1)
            End If
        Next

        ' Values are positional and must match the column order: number, text, an empty choice,
        ' empty answer text, and the default score as invariant text.
        DataGridViewParts.Rows.Add(nextNumber, "", Nothing, "", NumericDefaultScore.Value.ToString(CultureInfo.InvariantCulture))
        RefreshCorrectAnswerChoices()
        UpdateAnswerMapTagPreview()
    End Sub


    ''' <summary>
    ''' The choice list is not rebuilt, because choices depend only on the Options rows.
    ''' </summary>
    Private Sub ButtonRemovePart_Click(sender As Object, e As EventArgs)
        RemoveCurrentGridRow(DataGridViewParts)
        UpdateAnswerMapTagPreview()
    End Sub


    ''' <summary>
    ''' Only a real current row is removed. No current row, or the uncommitted new-row placeholder,
    ''' means nothing changes.
    ''' </summary>
    Private Shared Sub RemoveCurrentGridRow(grid As DataGridView)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            Return
        End If

        grid.Rows.Remove(grid.CurrentRow)
    End Sub

    ''' <summary>
    ''' Drops the current cell's edit before clearing. Under Mono a seeded first row's cell is in
    ''' edit mode with an empty editor that cannot be committed, so the current cell could not
    ''' leave the removed rows and would stay on a cell that no longer belongs to the grid.
    ''' </summary>
    Private Shared Sub ClearGridRows(grid As DataGridView)
        grid.CancelEdit()
        grid.Rows.Clear()
    End Sub


    ''' <summary>
    ''' Negative indexes belong to header cells and are skipped.
    ''' </summary>
    Private Sub FormatTrueFalseOptionCode(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If

        If GetSelectedLookupValue(ComboBoxQuestionType) <> "TrueFalse" Then
            Return
        End If
        If DataGridViewOptions.Columns(e.ColumnIndex).Name <> "OptionCode" Then
            Return
        End If

        ' Only the displayed text changes; the cell keeps T or F as its value. Setting
        ' FormattingApplied tells the grid to use the symbol as is, and other values get default
        ' formatting.
        Dim optionCode As String = Convert.ToString(e.Value, CultureInfo.InvariantCulture)

        Select Case optionCode
            Case "T"
                e.Value = "✔"
                e.FormattingApplied = True

            Case "F"
                e.Value = "✖"
                e.FormattingApplied = True
        End Select
    End Sub

    ''' <summary>
    ''' An option edit rebuilds the choices because they come from the Options rows, while a part
    ''' edit only updates the preview.
    ''' </summary>
    Private Sub AnswersGridChanged(sender As Object, e As DataGridViewCellEventArgs)
        If _loadingEditor Then
            Return
        End If

        If ReferenceEquals(sender, DataGridViewOptions) Then
            RefreshCorrectAnswerChoices()
        End If
        UpdateAnswerMapTagPreview()
    End Sub

    ''' <summary>
    ''' Row removals follow the same rule as cell changes and are also skipped while the editor is
    ''' being loaded.
    ''' </summary>
    Private Sub AnswersRowsChanged(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        If _loadingEditor Then
            Return
        End If

        If ReferenceEquals(sender, DataGridViewOptions) Then
            RefreshCorrectAnswerChoices()
        End If
        UpdateAnswerMapTagPreview()
    End Sub

    Private Sub AnswerMapSourceChanged(sender As Object, e As EventArgs)
        If _loadingEditor Then
            Return
        End If

        UpdateAnswerMapTagPreview()
    End Sub

    ''' <summary>
    ''' The academic year is required; term and period may be empty.
    ''' </summary>
    Private Sub ButtonAddAllowedPeriod_Click(sender As Object, e As EventArgs)
        Dim academicYear As String = TextBoxAcademicYear.Text.Trim()
        Dim termName As String = TextBoxTermName.Text.Trim()
        Dim periodName As String = TextBoxPeriodName.Text.Trim()

        If String.IsNullOrWhiteSpace(academicYear) Then
            MessageBox.Show(QbText("ErrorEnterAcademicYear", "Enter the academic year first."), QbText("PeriodMessageTitle", "Period"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            TextBoxAcademicYear.Focus()
            Return
        End If

        ' A period whose trimmed year, term and period all match an existing row, ignoring case,
        ' is not added again, and no message is shown.
        For Each row As DataGridViewRow In DataGridViewAllowedPeriods.Rows
            If row.IsNewRow Then
                Continue For
            End If
            If String.Equals(CellText(row, "AcademicYear"), academicYear, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(CellText(row, "TermName"), termName, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(CellText(row, "PeriodName"), periodName, StringComparison.OrdinalIgnoreCase) Then
                Return

            End If
        Next


        ' Only the period box is cleared, so more periods for the same year and term can be
        ' entered one after another.
        DataGridViewAllowedPeriods.Rows.Add(academicYear, termName, periodName)
        TextBoxPeriodName.Clear()
    End Sub

    Private Sub ButtonRemoveAllowedPeriod_Click(sender As Object, e As EventArgs)
        RemoveCurrentGridRow(DataGridViewAllowedPeriods)
    End Sub

End Class
