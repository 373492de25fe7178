' Drives the Item Bank side of the question editor: it lists saved items for the selected subject
' and type, creates, imports and deletes them through OMRReusableQuestionItemStore, and inserts a
' chosen item into the editor as a new part. Inserting runs PrepareLibraryOptions first, which may
' add or fill rows in DataGridViewOptions and returns the answer value that then goes into the new
' DataGridViewParts row. Essay items and per-part choice texts feed the same parts grid, the
' latter through the row Tag that RefreshPartSpecificChoiceLabels reads. Editor defaults for an
' unsaved question are kept in _editorDefaults, recorded on each change, written to a JSON file
' after a timer delay, and applied back when a new question is prepared or the type changes.
Imports System.Globalization

Partial Public Class FormQuestionBankManager
    Inherits Form

    ''' <summary>
    ''' Works out the answer value for a saved item. For MultipleChoice, WordBank and Matching it
    ''' also makes sure DataGridViewOptions holds the option rows that value refers to. The answer
    ''' is the first saved option flagged correct, and an item with none throws before any grid is
    ''' touched. The returned string goes into the part's answer column, so its form differs by
    ''' type: a normalized True/False value, an option code, or a WordBank option number. Any type
    ''' outside these four throws.
    ''' </summary>
    Private Function PrepareLibraryOptions(item As OMRReusableQuestionItemStore.SavedItem) As String
        Dim answer = item.Options.FirstOrDefault(Function(o) o.IsCorrect)
        If answer Is Nothing Then Throw New InvalidOperationException("The item has no saved answer.")

        ' True/False leaves the grids alone. The answer option's code and text are normalized
        ' first, and the item's own answer code and text are tried only when that gives an empty
        ' string.
        If item.TypeCode = "TrueFalse" Then
            Dim answerValue = NormalizeTrueFalseOptionValue(answer.Code, answer.Text)
            If answerValue.Length = 0 Then answerValue = NormalizeTrueFalseOptionValue(item.AnswerCode, item.AnswerText)
            If answerValue.Length = 0 Then Throw New InvalidOperationException("True/False options are inconsistent.")
            Return answerValue
        End If

        If item.TypeCode = "MultipleChoice" Then
            Dim currentRows = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)().
                Where(Function(r) Not r.IsNewRow).
                ToList()
            ' All over an empty list is True, so a grid with no rows counts as default just like
            ' one whose rows all have blank text.
            Dim isDefaultOptionGrid = currentRows.All(Function(r) String.IsNullOrWhiteSpace(CellText(r, "OptionText")))
            Dim hasPartsContent = DataGridViewParts.Rows.Cast(Of DataGridViewRow)().
                Any(Function(r) Not r.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(CellText(r, "PartText")))

            ' Only an untouched editor, with blank option texts and no part text, has its options
            ' replaced by the item's saved options. Otherwise the existing rows are kept, and only
            ' the item's options beyond the current row count are appended.
            If isDefaultOptionGrid AndAlso Not hasPartsContent Then
                ClearGridRows(DataGridViewOptions)
                For Each savedOption In item.Options
                    DataGridViewOptions.Rows.Add(savedOption.Number, savedOption.Code, savedOption.Text)
                Next
            ElseIf currentRows.Count < item.Options.Count Then
                ' Example: three current rows and five saved options add saved options 4 and 5 as
                ' rows numbered 4 and 5 with their saved codes. A code already used by one of the
                ' rows that existed before the loop, compared without case, throws; rows appended
                ' earlier in this loop stay in the grid.
                For i As Integer = currentRows.Count To item.Options.Count - 1
                    Dim savedOption = item.Options(i)
                    Dim optionCode = savedOption.Code
                    If currentRows.Any(Function(r) String.Equals(CellText(r, "OptionCode"), optionCode,
                                                                 StringComparison.OrdinalIgnoreCase)) Then
                        Throw New InvalidOperationException(
                            "Duplicate option codes prevent safe insertion of this item.")
                    End If
                    DataGridViewOptions.Rows.Add(i + 1, optionCode, savedOption.Text)
                Next
            End If
            Dim rows = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)().
                Where(Function(row) Not row.IsNewRow).
                ToList()
            ' The answer is matched by position, not by code: the index of the correct saved
            ' option picks the grid row at that index. Example: saved options A, B and C with B
            ' correct, and grid codes X, Y and Z, return Y. An index outside the grid rows throws.
            Dim correctIndex = item.Options.FindIndex(Function(optionItem) optionItem.IsCorrect)
            If correctIndex < 0 OrElse correctIndex >= rows.Count Then
                Throw New InvalidOperationException("Unable to identify the item answer.")
            End If
            Return CellText(rows(correctIndex), "OptionCode")
        End If

        If item.TypeCode = "WordBank" OrElse item.TypeCode = "Matching" Then
            ' WordBank and Matching need the answer text itself, since the answer row is found or
            ' created by its text.
            If String.IsNullOrWhiteSpace(answer.Text) Then Throw New InvalidOperationException("The answer text is empty.")

            Dim existing As DataGridViewRow = Nothing
            Dim blank As DataGridViewRow = Nothing
            ' The scan stops at the first row whose text equals the answer exactly, case included.
            ' Until then it remembers the first row with blank text as a fallback slot.
            For Each row As DataGridViewRow In DataGridViewOptions.Rows
                If row.IsNewRow Then Continue For
                If String.Equals(CellText(row, "OptionText"), answer.Text, StringComparison.Ordinal) Then
                    existing = row
                    Exit For
                End If
                If blank Is Nothing AndAlso String.IsNullOrWhiteSpace(CellText(row, "OptionText")) Then blank = row
            Next

            ' With no matching row, the first blank row is reused and given the answer text,
            ' keeping its number and code.
            If existing Is Nothing AndAlso blank IsNot Nothing Then
                existing = blank
                existing.Cells("OptionText").Value = answer.Text
            End If

            If existing Is Nothing Then
                ' The new row's number is one more than the largest numeric OptionNumber, or 1
                ' when none parse. Example: rows numbered 1, 2 and 4 give 5; non-numeric numbers
                ' are skipped.
                Dim nextNumber = 1
                For Each row As DataGridViewRow In DataGridViewOptions.Rows
                    If row.IsNewRow Then Continue For
                    Dim parsedNumber As Integer
                    If Integer.TryParse(CellText(row, "OptionNumber"), parsedNumber) Then
                        nextNumber = Math.Max(nextNumber, parsedNumber + 1)
                    End If
                Next

                ' Each type builds its own internal code. Matching takes one not already used in
                ' the grid, through UniqueMatchingCode.
                Dim internalCode = If(item.TypeCode = "WordBank",
                                      BuildWordBankInternalCode(nextNumber),
                                      UniqueMatchingCode(nextNumber))
                Dim rowIndex = DataGridViewOptions.Rows.Add(nextNumber, internalCode, answer.Text)
                existing = DataGridViewOptions.Rows(rowIndex)
            End If

            ' WordBank answers are returned as the option number and Matching answers as the
            ' option code, read from the found, reused or new row.
            Return If(item.TypeCode = "WordBank", CellText(existing, "OptionNumber"), CellText(existing, "OptionCode"))
        End If

        Throw New InvalidOperationException("Unsupported item type.")
    End Function

    ''' <summary>
    ''' Returns an option code not yet used in DataGridViewOptions, comparing without case. Letters
    ''' A to J are tried first, in order. Once all ten are taken, it counts up from nextNumber in
    ''' invariant-culture digits until a free one is found. Example: with A to J and "11" in use and
    ''' nextNumber 11, it returns "12".
    ''' </summary>
    Private Function UniqueMatchingCode(nextNumber As Integer) As String
        Dim used = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row As DataGridViewRow In DataGridViewOptions.Rows
            If Not row.IsNewRow Then used.Add(CellText(row, "OptionCode"))
        Next

        For Each letter In {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J"}
            If Not used.Contains(letter) Then Return letter
        Next

        Dim code = nextNumber.ToString(CultureInfo.InvariantCulture)
        While used.Contains(code)
            nextNumber += 1
            code = nextNumber.ToString(CultureInfo.InvariantCulture)
        End While

        Return code
    End Function

    ''' <summary>
    ''' Imports items from existing questions through the store, then reloads the list and reports
    ''' the count the store returned. Any exception that reaches this handler is shown as a warning
    ''' with its message.
    ''' </summary>
    Private Sub ButtonImportSavedItems_Click(sender As Object, e As EventArgs)
        Try
            Dim importedItemCount = OMRReusableQuestionItemStore.ImportOldQuestions()
            RefreshSavedItems()
            MessageBox.Show(OMRMessageBoxText.F("M093", "Imported {0} new items without changing existing questions.",
                                                importedItemCount.ToString(CultureInfo.CurrentCulture)),
                            OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a small dialog for writing a new bank item of the selected subject and type, and saves
    ''' it straight into the store. Only the four types in the check below are accepted; an empty
    ''' subject or any other type shows a message and stops.
    ''' </summary>
    Private Sub ButtonNewSavedItem_Click(sender As Object, e As EventArgs)
        Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        Dim typeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        If String.IsNullOrWhiteSpace(subjectUid) OrElse Not {"TrueFalse", "MultipleChoice", "Matching", "WordBank"}.Contains(typeCode) Then
            MessageBox.Show(OMRMessageBoxText.T("M095", "Select a subject and supported question type first."),
                            OMRMessageBoxText.T("M094", "Item Bank"))
            Return
        End If

        ' The dialog is laid out right to left in five rows: label, item text, answer label,
        ' answer editor and buttons. The fourth row takes all the spare height.
        Using itemForm As New Form() With {.Text = "Add New Item", .StartPosition = FormStartPosition.CenterParent, .Size = New Size(700, 500), .MinimumSize = New Size(590, 430), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(10)}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 105))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 35))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
            layout.Controls.Add(New Label With {.Text = "Item Text", .Dock = DockStyle.Fill}, 0, 0)
            Dim itemTextBox As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill}
            layout.Controls.Add(itemTextBox, 0, 1)
            layout.Controls.Add(New Label With {.Text = If(typeCode = "MultipleChoice", "Enter one option per line (code|text), then select the answer code below", "Correct Answer"), .Dock = DockStyle.Fill}, 0, 2)
            Dim answerTextBox As New TextBox With {.Dock = DockStyle.Top}
            Dim optionLinesTextBox As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
            Dim trueFalseCombo As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
            trueFalseCombo.Items.AddRange(New Object() {"T", "F"})
            trueFalseCombo.SelectedIndex = 0
            ' The answer editor depends on the type: a T/F drop-down that starts on T, the option
            ' lines plus an answer code box for MultipleChoice, or a single answer text box
            ' otherwise.
            If typeCode = "TrueFalse" Then
                layout.Controls.Add(trueFalseCombo, 0, 3)
            ElseIf typeCode = "MultipleChoice" Then
                Dim mcPanel As New Panel() With {.Dock = DockStyle.Fill}
                SetCueBanner(answerTextBox, "Correct answer code (matching an option)")
                optionLinesTextBox.Text = "A|" & Environment.NewLine & "B|" & Environment.NewLine & "C|" & Environment.NewLine & "D|"
                optionLinesTextBox.Dock = DockStyle.Fill
                answerTextBox.Dock = DockStyle.Bottom
                ' The Fill box is added before the Bottom box. Docking is laid out from the last
                ' added control backwards, so the answer box takes its strip at the bottom and the
                ' option lines fill what is left.
                mcPanel.Controls.Add(optionLinesTextBox)
                mcPanel.Controls.Add(answerTextBox)
                layout.Controls.Add(mcPanel, 0, 3)
            Else
                layout.Controls.Add(answerTextBox, 0, 3)
            End If
            Dim buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim saveButton As New Button() With {.Text = "Save Item", .Width = 110}
            Dim cancelButton As New Button() With {.Text = "Cancel", .Width = 90, .DialogResult = DialogResult.Cancel}
            buttonPanel.Controls.Add(saveButton)
            buttonPanel.Controls.Add(cancelButton)
            layout.Controls.Add(buttonPanel, 0, 4)
            itemForm.Controls.Add(layout)
            ' CancelButton lets Escape close the dialog with Cancel. Save has no DialogResult and
            ' closes the dialog only after the handler has saved the item.
            itemForm.CancelButton = cancelButton

            AddHandler saveButton.Click,
                Sub(controlSender, controlEventArgs)
                    ' The answer box is read for every type and then replaced by the drop-down
                    ' value for True/False. TrueFalse item text goes through
                    ' StatementFromDisplayPrefix instead of a plain trim.
                    Dim answerValue = answerTextBox.Text.Trim()
                    Dim itemText = If(typeCode = "TrueFalse",
                                      OMRReusableQuestionItemStore.StatementFromDisplayPrefix(itemTextBox.Text),
                                      itemTextBox.Text.Trim())
                    If typeCode = "TrueFalse" Then answerValue = trueFalseCombo.SelectedItem.ToString()
                    If typeCode = "MultipleChoice" Then
                        Dim parsedOptions As New List(Of OMRReusableQuestionItemStore.SavedOption)()
                        ' Blank lines are skipped and use up no number, so options are numbered 1,
                        ' 2, 3 in the order of the non-blank lines.
                        For Each line In optionLinesTextBox.Lines
                            If String.IsNullOrWhiteSpace(line) Then Continue For
                            ' Splitting into at most two parts keeps any later "|" inside the
                            ' option text. A line with no "|" at all stops the save and leaves the
                            ' dialog open for correction.
                            Dim parts = line.Split({"|"c}, 2)
                            If parts.Length <> 2 Then
                                MessageBox.Show(itemForm, "Each option must use code|text.", OMRMessageBoxText.T("M094", "Item Bank"),
                                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Return
                            End If
                            parsedOptions.Add(New OMRReusableQuestionItemStore.SavedOption(
                                parsedOptions.Count + 1, parts(0).Trim(), parts(1).Trim(), False))
                        Next
                        ' An option is marked correct only when its trimmed code equals the
                        ' trimmed answer exactly, case included. Example: answer "b" does not mark
                        ' an option whose code is "B".
                        Dim saveOptions = New List(Of OMRReusableQuestionItemStore.SavedOption)()
                        For Each [option] In parsedOptions
                            saveOptions.Add(New OMRReusableQuestionItemStore.SavedOption(
                                [option].Number, [option].Code, [option].Text, [option].Code = answerValue))
                        Next
                        OMRReusableQuestionItemStore.SaveItem(subjectUid, typeCode, itemText, saveOptions)
                    Else
                        OMRReusableQuestionItemStore.SaveItem(subjectUid, typeCode, itemText, answerValue)
                    End If
                    ' Setting OK makes ShowDialog below return OK, which is the only path that
                    ' reloads the saved items list.
                    itemForm.DialogResult = DialogResult.OK
                    itemForm.Close()
                End Sub
            If itemForm.ShowDialog(Me) = DialogResult.OK Then RefreshSavedItems()
        End Using
    End Sub

    ''' <summary>
    ''' Lets the user pick essay items for the selected subject and adds each as a new part of the
    ''' editor's question, switching the question type to Essay when needed. Nothing changes unless
    ''' the picker closes with OK.
    ''' </summary>
    Private Sub OpenEssayItemBank(sender As Object, e As EventArgs)
        Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        If String.IsNullOrWhiteSpace(subjectUid) Then
            MessageBox.Show(Me, "Select a subject first.", "Essay Items", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using bank As New FormEssayItemBank(subjectUid, True)
            If bank.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Switching type asks for confirmation only when some part already has text, and the
            ' default button is No. Declining leaves both the type and the parts as they were.
            If Not String.Equals(GetSelectedLookupValue(ComboBoxQuestionType), "Essay", StringComparison.Ordinal) Then
                If DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Any(Function(row) Not row.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(CellText(row, "PartText"))) AndAlso
                   MessageBox.Show(Me, "Changing to Essay will clear the current unsaved part editor. Continue?",
                                   "Essay Items", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Return
                End If
                SelectLookup(ComboBoxQuestionType, "Essay")
            End If

            ' The next part number is one past the highest numeric PartNumber, or 1 when none
            ' parse.
            Dim partNumber = 1
            For Each row As DataGridViewRow In DataGridViewParts.Rows
                Dim number As Integer
                If Not row.IsNewRow AndAlso Integer.TryParse(CellText(row, "PartNumber"), number) Then partNumber = Math.Max(partNumber, number + 1)
            Next
            ' A first row with no text and no answer is treated as a placeholder. It is removed
            ' and numbering restarts at 1 when no other parts remain.
            If DataGridViewParts.Rows.Count > 0 Then
                Dim firstRow = DataGridViewParts.Rows(0)
                If Not firstRow.IsNewRow AndAlso String.IsNullOrWhiteSpace(CellText(firstRow, "PartText")) AndAlso String.IsNullOrWhiteSpace(CellText(firstRow, "CorrectAnswerText")) Then
                    ' The pending cell edit is cancelled before the row is removed, so no edit is
                    ' left on a removed row. Example: a blank part 1 and a part 2 give next number
                    ' 3; the blank row goes and numbering continues at 3.
                    DataGridViewParts.CancelEdit()
                    DataGridViewParts.Rows.Remove(firstRow)
                    If Not DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Not r.IsNewRow) Then partNumber = 1
                End If
            End If
            For Each essayItem In bank.SelectedEssayItems
                ' Each essay row leaves the third column empty. The next two columns take the
                ' model answer and the maximum score, written with invariant culture.
                DataGridViewParts.Rows.Add(partNumber, essayItem.Text, Nothing, essayItem.ModelAnswer, essayItem.MaxScore.ToString(CultureInfo.InvariantCulture))
                partNumber += 1
            Next
            ' A question with no text gets a generic title. The parts stay only in the editor
            ' until the user saves.
            If String.IsNullOrWhiteSpace(TextBoxQuestionText.Text) Then TextBoxQuestionText.Text = "Essay Questions"
            SetStatus("Added essay paragraphs to the editor. Review and click Save to create the final question.")
        End Using
    End Sub

    ''' <summary>
    ''' Imports items from a JSON file into the Item Bank for the selected subject through
    ''' OMRQuestionJsonImporter, passing the default score control's value. A Nothing result ends
    ''' quietly with no refresh or status. Otherwise the list is reloaded and the counts of saved
    ''' and duplicate items go to the status line. Any exception is shown as an error.
    ''' </summary>
    Private Sub ButtonImportJsonSavedItems_Click(sender As Object, e As EventArgs)
        Try
            Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
            If String.IsNullOrWhiteSpace(subjectUid) Then
                MessageBox.Show(Me, "Select a subject before importing JSON.", "Import JSON",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Dim result = OMRQuestionJsonImporter.ImportFromFile(Me, subjectUid, NumericDefaultScore.Value)
            If result Is Nothing Then Return
            RefreshSavedItems()
            SetStatus(String.Format(CultureInfo.CurrentCulture, "JSON import: {0} items added to the Item Bank; {1} duplicates skipped. No final questions were created.", result.SavedReusableParts, result.Duplicates))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Import JSON", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a review grid of True/False statements with their answers, and saves the rows left
    ''' ticked as TrueFalse bank items in one SaveItems call. Every row starts ticked, and
    ''' statements and answers can be edited before import.
    ''' </summary>
    Private Sub ShowTrueFalseJsonPreview(source As List(Of KeyValuePair(Of String, Boolean)), subjectUid As String)
        Using dialog As New Form() With {.Text = "Import True/False JSON - Review", .StartPosition = FormStartPosition.CenterParent, .Size = New Size(950, 620), .MinimumSize = New Size(700, 450), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True}
            Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(10)}
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
            Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells, .RowHeadersVisible = False, .RightToLeft = RightToLeft.Yes}
            grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Selected", .HeaderText = "Import", .Width = 75})
            grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Statement", .HeaderText = "Statement", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .DefaultCellStyle = New DataGridViewCellStyle() With {.WrapMode = DataGridViewTriState.True}})
            Dim answerColumn As New DataGridViewComboBoxColumn() With {.Name = "Correct", .HeaderText = "Correct Answer", .Width = 140, .FlatStyle = FlatStyle.Flat}
            answerColumn.Items.AddRange(New Object() {"True", "False"})
            grid.Columns.Add(answerColumn)
            For Each pair In source
                ' Each boolean becomes the text "True" or "False" to match the combo column's
                ' items, and that text is what is saved as the answer.
                grid.Rows.Add(True, pair.Key, If(pair.Value, "True", "False"))
            Next
            Dim buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            Dim importButton As New Button() With {.Text = "Import Selected", .Width = 150, .Height = 34}
            Dim cancelButton As New Button() With {.Text = "Cancel", .Width = 100, .Height = 34, .DialogResult = DialogResult.Cancel}
            buttonPanel.Controls.Add(importButton)
            buttonPanel.Controls.Add(cancelButton)
            layout.Controls.Add(grid, 0, 0)
            layout.Controls.Add(buttonPanel, 0, 1)
            dialog.Controls.Add(layout)
            dialog.CancelButton = cancelButton
            AddHandler importButton.Click,
                Sub()
                    Dim stagingItems = New List(Of OMRReusableQuestionItemStore.StagingItem)()
                    For Each row As DataGridViewRow In grid.Rows
                        ' CBool on an empty checkbox value gives False, so such rows are skipped
                        ' like unticked ones.
                        If row.IsNewRow OrElse Not CBool(row.Cells("Selected").Value) Then Continue For
                        ' Each staged item gets the subject passed in, its statement through
                        ' StatementFromDisplayPrefix, the answer text from the Correct column and
                        ' an empty option list.
                        stagingItems.Add(New OMRReusableQuestionItemStore.StagingItem(subjectUid, "TrueFalse",
                                            OMRReusableQuestionItemStore.StatementFromDisplayPrefix(CellText(row, "Statement")),
                                            CellText(row, "Correct"), New List(Of OMRReusableQuestionItemStore.SavedOption)()))
                    Next
                    OMRReusableQuestionItemStore.SaveItems(stagingItems)
                    dialog.DialogResult = DialogResult.OK
                    dialog.Close()
                End Sub
            ' The dialog's result is not used here. Closing with Cancel or the window button saves
            ' nothing.
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Fills rows 4 and 5 of the answers section: the Item Bank buttons, then the filter box over
    ''' the list of saved items for the editor's subject and type.
    ''' </summary>
    Private Sub BuildSavedItemsSection(host As TableLayoutPanel)
        ' The panel flows right to left, so the first button in the list sits at the right edge.
        ' Each tuple pairs a button with the key and fallback text passed to QbText for its label.
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = True}
        For Each entry In {Tuple.Create(ButtonNewSavedItem, "ButtonNewSavedItem", "New Item"), Tuple.Create(ButtonImportSavedItems, "ButtonImportSavedItems", "Import Old Questions"),
                           Tuple.Create(ButtonImportJsonSavedItems, "ButtonImportJsonSavedItems", "Import JSON"), Tuple.Create(ButtonInsertSavedItem, "ButtonInsertSavedItem", "Insert Item"),
                           Tuple.Create(ButtonDeleteSavedItem, "ButtonDeleteSavedItem", "Delete Item"), Tuple.Create(ButtonDeleteAllSavedItems, "ButtonDeleteAllSavedItems", "Delete All Items"),
                           Tuple.Create(ButtonEssayItems, "ButtonEssayItems", "Essay Items"), Tuple.Create(ButtonEditPartChoices, "ButtonEditPartChoices", "Part Choices")}
            entry.Item1.Text = QbText(entry.Item2, entry.Item3) : entry.Item1.AutoSize = True
            buttons.Controls.Add(entry.Item1)
        Next
        host.Controls.Add(buttons, 0, 4)

        ' ListViewSavedItems is added before TextBoxItemFilter, so the filter docks at the top and
        ' the list fills the rest.
        Dim listPanel As New Panel() With {.Dock = DockStyle.Fill}
        TextBoxItemFilter.Dock = DockStyle.Top
        ListViewSavedItems.Dock = DockStyle.Fill : ListViewSavedItems.View = View.Details : ListViewSavedItems.FullRowSelect = True
        ListViewSavedItems.MultiSelect = False : ListViewSavedItems.HideSelection = False : ListViewSavedItems.RightToLeft = RightToLeft.Yes : ListViewSavedItems.RightToLeftLayout = True
        ListViewSavedItems.Columns.Add(QbText("ColumnSavedItem", "Saved item"), 330, HorizontalAlignment.Right)
        ListViewSavedItems.Columns.Add(QbText("ColumnSavedItemAnswer", "Answer"), 160, HorizontalAlignment.Right)
        listPanel.Controls.Add(ListViewSavedItems) : listPanel.Controls.Add(TextBoxItemFilter)
        host.Controls.Add(listPanel, 0, 5)

        ' Every keystroke in the filter reloads the list from the store. Double-clicking a list
        ' row inserts it just as the Insert button does.
        AddHandler TextBoxItemFilter.TextChanged, Sub() RefreshSavedItems()
        AddHandler ListViewSavedItems.DoubleClick, AddressOf ButtonInsertSavedItem_Click
        AddHandler ButtonNewSavedItem.Click, AddressOf ButtonNewSavedItem_Click
        AddHandler ButtonImportSavedItems.Click, AddressOf ButtonImportSavedItems_Click
        AddHandler ButtonImportJsonSavedItems.Click, AddressOf ButtonImportJsonSavedItems_Click
        AddHandler ButtonInsertSavedItem.Click, AddressOf ButtonInsertSavedItem_Click
        AddHandler ButtonDeleteSavedItem.Click, AddressOf ButtonDeleteSavedItem_Click
        AddHandler ButtonDeleteAllSavedItems.Click, AddressOf ButtonDeleteAllSavedItems_Click
        AddHandler ButtonEssayItems.Click, AddressOf OpenEssayItemBank
        AddHandler ButtonEditPartChoices.Click, AddressOf ButtonEditPartChoices_Click
    End Sub

    ''' <summary>
    ''' Lists the saved items of the editor's subject and type whose text contains the filter,
    ''' ignoring case. A True/False statement is shown after its answer mark.
    ''' </summary>
    Private Sub RefreshSavedItems()
        ' _savedItems is cleared and refilled on every call. Each list row's Tag holds the
        ' matching SavedItem, which Insert and Delete read back.
        Try
            _savedItems.Clear()
            Dim filter = TextBoxItemFilter.Text.Trim()
            ' An empty filter, after trimming, keeps every item of the selected subject and type.
            _savedItems.AddRange(OMRReusableQuestionItemStore.GetItems(GetSelectedSubjectUid(ComboBoxSubject), GetSelectedLookupValue(ComboBoxQuestionType)).
                Where(Function(item) filter.Length = 0 OrElse item.Text.IndexOf(filter, StringComparison.CurrentCultureIgnoreCase) >= 0))
            ' BeginUpdate suspends redrawing while the rows are rebuilt. EndUpdate sits in
            ' Finally, so the list resumes drawing even if adding a row throws.
            ListViewSavedItems.BeginUpdate()
            Try
                ListViewSavedItems.Items.Clear()
                For Each item In _savedItems
                    ' Any answer code other than "T", including a blank one, gets the ✖ mark.
                    Dim text = If(item.TypeCode = "TrueFalse", If(item.AnswerCode = "T", "✔ ", "✖ ") & item.Text, item.Text)
                    Dim row As New ListViewItem(text) With {.Tag = item}
                    row.SubItems.Add(item.AnswerText)
                    ListViewSavedItems.Items.Add(row)
                Next
            Finally
                ListViewSavedItems.EndUpdate()
            End Try
        Catch ex As Exception
            ' Errors reach only the status line, so a failing refresh while typing raises no
            ' dialog.
            SetStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the selected saved item to the editor as a new part, with its options prepared by
    ''' PrepareLibraryOptions and its answer chosen. An empty first part is replaced.
    ''' </summary>
    Private Sub ButtonInsertSavedItem_Click(sender As Object, e As EventArgs)
        ' Nothing happens without a selection. MultiSelect is off, so the first selected item is
        ' the only one.
        If ListViewSavedItems.SelectedItems.Count = 0 Then Return
        Dim item = DirectCast(ListViewSavedItems.SelectedItems(0).Tag, OMRReusableQuestionItemStore.SavedItem)
        Try
            ' Committing the parts grid's pending edit first makes the number and blank-row checks
            ' below see the typed values.
            DataGridViewParts.EndEdit()
            ' PrepareLibraryOptions runs before anything is added to the parts grid, so an item it
            ' rejects adds no part. Option rows it already appended before throwing stay in the
            ' options grid.
            Dim answerValue = PrepareLibraryOptions(item)
            ' The answer choices are rebuilt only after the options grid has been updated.
            RefreshCorrectAnswerChoices()
            Dim partNumber = 1
            For Each row As DataGridViewRow In DataGridViewParts.Rows
                Dim number As Integer
                If Not row.IsNewRow AndAlso Integer.TryParse(CellText(row, "PartNumber"), number) Then partNumber = Math.Max(partNumber, number + 1)
            Next
            ' A first row with no text and no chosen answer is treated as a placeholder and
            ' replaced, as in OpenEssayItemBank. Here the check uses the CorrectAnswerChoice
            ' column.
            If DataGridViewParts.Rows.Count > 0 AndAlso Not DataGridViewParts.Rows(0).IsNewRow AndAlso String.IsNullOrWhiteSpace(CellText(DataGridViewParts.Rows(0), "PartText")) AndAlso
               String.IsNullOrWhiteSpace(CellText(DataGridViewParts.Rows(0), "CorrectAnswerChoice")) Then
                DataGridViewParts.CancelEdit()
                DataGridViewParts.Rows.RemoveAt(0)
                If Not DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Not r.IsNewRow) Then partNumber = 1
            End If
            ' A saved item without its own score takes the editor's default score. Example: no
            ' score and a default of 2 write "2".
            Dim score = If(item.Score, NumericDefaultScore.Value)
            ' The answer value from PrepareLibraryOptions goes into the third column, and the
            ' fourth stays empty for a bank item.
            DataGridViewParts.Rows.Add(partNumber, item.Text, answerValue, "", score.ToString(CultureInfo.InvariantCulture))
            UpdateAnswerMapTagPreview()
            SetStatus(QbText("StatusSavedItemInserted", "Item inserted as a new part. Save the question to keep it."))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected bank item by Id after a Yes/No prompt whose default is No, then reloads
    ''' the list. Store errors are shown as errors.
    ''' </summary>
    Private Sub ButtonDeleteSavedItem_Click(sender As Object, e As EventArgs)
        If ListViewSavedItems.SelectedItems.Count = 0 Then Return
        Dim item = DirectCast(ListViewSavedItems.SelectedItems(0).Tag, OMRReusableQuestionItemStore.SavedItem)
        If MessageBox.Show(Me, QbText("ConfirmDeleteSavedItem", "Delete the selected item from the Item Bank?"), OMRMessageBoxText.T("M094", "Item Bank"),
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            OMRReusableQuestionItemStore.DeleteItem(item.Id)
            RefreshSavedItems()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every item in the Item Bank after showing the total and asking for confirmation,
    ''' with No as the default. A count of zero or less only sets a status message. The store's
    ''' receipt supplies the removed count and a backup path for the status line.
    ''' </summary>
    Private Sub ButtonDeleteAllSavedItems_Click(sender As Object, e As EventArgs)
        Try
            Dim total = OMRReusableQuestionItemStore.CountAllItems()
            If total <= 0 Then
                SetStatus(QbText("BulkNoSavedItems", "The Item Bank is empty."))
                Return
            End If
            If MessageBox.Show(Me, String.Format(QbText("BulkDeleteSavedItemsConfirm", "Delete all {0} items from the Item Bank? A full database backup will be saved first."), total),
                               OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            Dim receipt = OMRReusableQuestionItemStore.DeleteAllItems()
            RefreshSavedItems()
            SetStatus(String.Format(QbText("BulkSavedItemsDone", "Removed {0} items. Backup: {1}"), receipt.Count, receipt.BackupPath))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the option texts that the current MultipleChoice part shows, under the question's own
    ''' numbers and codes. The list rides in the row Tag, which CollectEditorData saves as the
    ''' part's ChoiceOptions. Leaving every text empty removes the part's own list.
    ''' </summary>
    Private Sub ButtonEditPartChoices_Click(sender As Object, e As EventArgs)
        ' A current, committed part row is required; the new-row placeholder is ignored.
        Dim partRow = DataGridViewParts.CurrentRow
        If partRow Is Nothing OrElse partRow.IsNewRow Then Return
        Dim current = TryCast(partRow.Tag, List(Of QuestionBankRepository.QuestionOptionData))
        Using editor As New Form() With {.Text = QbText("PartChoicesTitle", "Part Choices"), .StartPosition = FormStartPosition.CenterParent, .Size = New Size(560, 400), .RightToLeft = RightToLeft.Yes, .RightToLeftLayout = True}
            Dim grid As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False}
            grid.Columns.Add("OptionNumber", QbText("ColumnOptionNumber", "Option Number")) : grid.Columns.Add("OptionCode", QbText("ColumnOptionCode", "Code"))
            grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "OptionText", .HeaderText = QbText("ColumnOptionText", "Option Text"), .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            grid.Columns("OptionNumber").ReadOnly = True : grid.Columns("OptionCode").ReadOnly = True
            ' The dialog lists one row per question option, with read-only number and code. It
            ' shows the part's own text for that option when a saved OptionNumber matches as
            ' invariant text, and blank otherwise.
            For Each optionRow As DataGridViewRow In DataGridViewOptions.Rows
                If optionRow.IsNewRow Then Continue For
                Dim number = CellText(optionRow, "OptionNumber")
                Dim saved = If(current, New List(Of QuestionBankRepository.QuestionOptionData)()).FirstOrDefault(Function(o) o.OptionNumber.ToString(CultureInfo.InvariantCulture) = number)
                grid.Rows.Add(number, CellText(optionRow, "OptionCode"), If(saved Is Nothing, String.Empty, saved.OptionText))
            Next
            ' Only OK applies changes. Closing the window any other way returns before the Tag or
            ' the labels are touched.
            Dim okButton As New Button() With {.Text = QbText("ButtonOk", "OK"), .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            editor.Controls.Add(grid) : editor.Controls.Add(okButton) : editor.AcceptButton = okButton
            If editor.ShowDialog(Me) <> DialogResult.OK Then Return
            ' EndEdit commits a cell that was still being edited when OK was pressed, so its text
            ' is collected.
            grid.EndEdit()
            Dim choices As New List(Of QuestionBankRepository.QuestionOptionData)()
            For Each row As DataGridViewRow In grid.Rows
                Dim number As Integer
                ' Rows with blank text are dropped, so the stored list holds only options that
                ' have a part-specific text.
                If Integer.TryParse(CellText(row, "OptionNumber"), number) AndAlso Not String.IsNullOrWhiteSpace(CellText(row, "OptionText")) Then
                    choices.Add(New QuestionBankRepository.QuestionOptionData() With {.OptionNumber = number, .OptionCode = CellText(row, "OptionCode"), .OptionText = CellText(row, "OptionText")})
                End If
            Next
            ' An empty list is stored as Nothing, and RefreshPartSpecificChoiceLabels skips a row
            ' whose Tag is not a list.
            partRow.Tag = If(choices.Count > 0, choices, Nothing)
        End Using
        RefreshPartSpecificChoiceLabels()
    End Sub

    ''' <summary>
    ''' Gives each MultipleChoice part that carries its own choices a list whose labels show those
    ''' texts. The values stay the question's option codes, so the selection is kept.
    ''' </summary>
    Private Sub RefreshPartSpecificChoiceLabels()
        ' The column must be bound to a List(Of CorrectAnswerChoiceItem) and the type must be
        ' MultipleChoice; otherwise nothing changes.
        Dim column = TryCast(DataGridViewParts.Columns("CorrectAnswerChoice"), DataGridViewComboBoxColumn)
        Dim choices = If(column Is Nothing, Nothing, TryCast(column.DataSource, List(Of CorrectAnswerChoiceItem)))
        If choices Is Nothing OrElse GetSelectedLookupValue(ComboBoxQuestionType) <> "MultipleChoice" Then Return
        For Each row As DataGridViewRow In DataGridViewParts.Rows
            Dim partChoices = TryCast(row.Tag, List(Of QuestionBankRepository.QuestionOptionData))
            Dim cell = TryCast(row.Cells("CorrectAnswerChoice"), DataGridViewComboBoxCell)
            ' Rows without their own list are skipped and left as they are.
            If row.IsNewRow OrElse partChoices Is Nothing OrElse cell Is Nothing Then Continue For
            ' Each label copies the column choice's Value and Code. It takes the part's text for
            ' the same code, compared without case, and falls back to the column's answer text.
            ' Example: if the part list gives code B the text "Paris", that text is shown for B
            ' while the value stays B's.
            Dim labels = choices.Select(Function(choice) New CorrectAnswerChoiceItem() With {
                .Value = choice.Value, .Code = choice.Code,
                .AnswerText = If(partChoices.FirstOrDefault(Function(o) String.Equals(o.OptionCode, choice.Code, StringComparison.OrdinalIgnoreCase))?.OptionText, choice.AnswerText)}).ToList()
            ' A per-cell DataSource overrides the column's list for this cell only. The values are
            ' unchanged, so the cell's chosen answer still matches an entry.
            cell.DisplayMember = "Display" : cell.ValueMember = "Value" : cell.DataSource = labels
        Next
    End Sub

    ''' <summary>
    ''' Each date picker in these three handlers is enabled only while its check box is ticked.
    ''' </summary>
    Private Sub SetDateControlsEnabled(sender As Object, e As EventArgs)
        DateTimeQuestionDate.Enabled = CheckBoxQuestionDate.Checked
    End Sub

    Private Sub UpdateValidFromState()
        DateTimeValidFrom.Enabled = CheckBoxValidFrom.Checked
    End Sub

    Private Sub UpdateValidUntilState()
        DateTimeValidUntil.Enabled = CheckBoxValidUntil.Checked
    End Sub

    ''' <summary>
    ''' Holds the defaults read from and written to EditorDefaultsPath. It stays Nothing until
    ''' InitializeEditorDefaults runs, and every method that uses it checks for that.
    ''' </summary>
    Private _editorDefaults As QuestionEditorDefaults

    Private Shared ReadOnly Property EditorDefaultsPath As String
        Get
            ' The defaults file is located through OMRUserStorage.IniPath under the name given
            ' here.
            Return OMRUserStorage.IniPath("question_editor_defaults.json")
        End Get
    End Property

    ''' <summary>
    ''' Loads the saved editor defaults, applies them to the new question, and saves the editor's
    ''' choices again 600 ms after each change.
    ''' </summary>
    Private Sub InitializeEditorDefaults()
        ' Fresh defaults are used when the file is missing or holds a JSON null, and also when
        ' reading or parsing fails; such an error only goes to the status line.
        _editorDefaults = New QuestionEditorDefaults()
        Try
            If IO.File.Exists(EditorDefaultsPath) Then _editorDefaults = If(System.Text.Json.JsonSerializer.Deserialize(Of QuestionEditorDefaults)(IO.File.ReadAllText(EditorDefaultsPath)), _editorDefaults)
        Catch ex As Exception
            SetStatus(ex.Message)
        End Try
        ' The timer's Tick runs the save, and the timer is disposed with the form.
        AddHandler _defaultsSaveTimer.Tick, AddressOf SaveEditorDefaults
        AddHandler Disposed, Sub() _defaultsSaveTimer.Dispose()
        ' Changes to these controls and to option cells all schedule a save. PrepareNewQuestion
        ' runs last, after every handler is wired.
        For Each combo In {ComboBoxSubject, ComboBoxQuestionType, ComboBoxDifficulty, ComboBoxStatus}
            AddHandler combo.SelectedIndexChanged, AddressOf EditorDefaultsChanged
        Next
        AddHandler NumericDefaultScore.ValueChanged, AddressOf EditorDefaultsChanged
        AddHandler CheckBoxQuestionDate.CheckedChanged, AddressOf EditorDefaultsChanged
        AddHandler DateTimeQuestionDate.ValueChanged, AddressOf EditorDefaultsChanged
        AddHandler TextBoxQuestionText.TextChanged, AddressOf EditorDefaultsChanged
        AddHandler DataGridViewOptions.CellValueChanged, AddressOf EditorDefaultsChanged
        PrepareNewQuestion()
    End Sub

    ''' <summary>
    ''' Records the text and options typed for the active type, then restarts the save delay.
    ''' </summary>
    Private Sub EditorDefaultsChanged(sender As Object, e As EventArgs)
        ' Changes are ignored while the editor is loading, before the defaults exist, and while an
        ' existing question (id above zero) is open, so editing a saved question never alters the
        ' defaults.
        If _loadingEditor OrElse _editorDefaults Is Nothing OrElse _currentQuestionId > 0 Then Return
        Dim typeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        ' Text and options are stored under a type only while that type matches
        ' _activeEditorTypeCode, ignoring case. When they differ nothing is recorded, but the save
        ' is still scheduled.
        If typeCode.Length > 0 AndAlso String.Equals(typeCode, _activeEditorTypeCode, StringComparison.OrdinalIgnoreCase) Then
            _editorDefaults.TextByType(typeCode) = TextBoxQuestionText.Text
            _editorDefaults.OptionsByType(typeCode) = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).
                Select(Function(r) New EditorOptionDefault() With {.Number = CellText(r, "OptionNumber"), .Code = CellText(r, "OptionCode"), .Text = CellText(r, "OptionText")}).ToList()
        End If
        ' Stopping and restarting the timer restarts its delay, so a burst of changes leads to a
        ' single save after the last one.
        _defaultsSaveTimer.Stop()
        _defaultsSaveTimer.Start()
    End Sub

    Private Sub SaveEditorDefaults(sender As Object, e As EventArgs)
        ' Stopping the timer first makes each scheduled save run only once.
        _defaultsSaveTimer.Stop()
        If _editorDefaults Is Nothing Then Return
        ' Subject, type, difficulty, score, status and date are read from the controls at save
        ' time, not recorded per change. Only the per-type text and options come from
        ' EditorDefaultsChanged.
        _editorDefaults.SubjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        _editorDefaults.TypeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        _editorDefaults.Difficulty = GetSelectedDifficultyLevel()
        _editorDefaults.Score = NumericDefaultScore.Value
        _editorDefaults.Status = GetSelectedTextValue(ComboBoxStatus)
        _editorDefaults.HasDate = CheckBoxQuestionDate.Checked
        ' Only the date part of the picker value is kept.
        _editorDefaults.QuestionDate = DateTimeQuestionDate.Value.Date
        Try
            ' The whole object is rewritten each time. A write error only goes to the status line,
            ' and the in-memory defaults stay as they are.
            IO.File.WriteAllText(EditorDefaultsPath, System.Text.Json.JsonSerializer.Serialize(_editorDefaults))
        Catch ex As Exception
            SetStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the saved subject, type, difficulty, score, status and date into the new question.
    ''' </summary>
    Private Sub ApplyEditorDefaults()
        If _editorDefaults Is Nothing Then Return
        ' A saved subject is selected only when it is still among the known subjects; otherwise
        ' the current selection stays.
        If _subjectNameByUid.ContainsKey(_editorDefaults.SubjectUid) Then SelectSubject(_editorDefaults.SubjectUid)
        SelectLookup(ComboBoxQuestionType, _editorDefaults.TypeCode)
        SelectDifficulty(_editorDefaults.Difficulty)
        ' The saved score is clamped into the control's range, because setting Value outside
        ' Minimum to Maximum throws. Example: 150 with a maximum of 100 becomes 100.
        NumericDefaultScore.Value = Math.Min(NumericDefaultScore.Maximum, Math.Max(NumericDefaultScore.Minimum, _editorDefaults.Score))
        SelectTextValue(ComboBoxStatus, _editorDefaults.Status)
        CheckBoxQuestionDate.Checked = _editorDefaults.HasDate
        ' Without a saved date the picker shows today.
        DateTimeQuestionDate.Value = If(_editorDefaults.HasDate, _editorDefaults.QuestionDate, Date.Today)
    End Sub

    ''' <summary>
    ''' Brings back the options last typed for the newly selected type of an unsaved question, and
    ''' its text when the text box is empty. True/False keeps its fixed options.
    ''' </summary>
    Private Sub RestoreTextAndOptionsForSelectedType()
        Dim typeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        ' Only an unsaved question with a selected type is restored.
        If _editorDefaults Is Nothing OrElse _currentQuestionId > 0 OrElse typeCode.Length = 0 Then Return
        Dim savedText As String = Nothing
        ' Saved text for the type fills the question box only when it is empty, so text already
        ' typed is not overwritten.
        If TextBoxQuestionText.TextLength = 0 AndAlso _editorDefaults.TextByType.TryGetValue(typeCode, savedText) Then TextBoxQuestionText.Text = savedText
        Dim savedOptions As List(Of EditorOptionDefault) = Nothing
        ' True/False is skipped, and so is a type with no saved options or an empty list; in those
        ' cases the grid keeps its current rows.
        If typeCode = "TrueFalse" OrElse Not _editorDefaults.OptionsByType.TryGetValue(typeCode, savedOptions) OrElse savedOptions.Count = 0 Then Return
        ' The saved rows replace all of the grid's rows, and the answer choices are then rebuilt
        ' from them.
        ClearGridRows(DataGridViewOptions)
        For Each item In savedOptions
            DataGridViewOptions.Rows.Add(item.Number, item.Code, item.Text)
        Next
        RefreshCorrectAnswerChoices()
    End Sub

End Class
