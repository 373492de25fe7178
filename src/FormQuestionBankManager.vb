Imports System.Globalization

Partial Public Class FormQuestionBankManager
    Inherits Form

    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    End Function

    ''' <summary>
    ''' Works out the answer value to put in the editor for a saved item and fits the options grid
    ''' to it. The shape of the value depends on the type: a normalized True/False value, an option
    ''' code for MultipleChoice and Matching, or an option number for WordBank. Throws if no saved
    ''' option is marked correct or the type is not handled.
    ''' </summary>
    Private Function PrepareLibraryOptions(item As OMRReusableQuestionItemStore.SavedItem) As String
        Dim answer = item.Options.FirstOrDefault(Function(o) o.IsCorrect)
        If answer Is Nothing Then Throw New InvalidOperationException("The item has no saved answer.")

        If item.TypeCode = "TrueFalse" Then
            Dim answerValue = NormalizeTrueFalseOptionValue(answer.Code, answer.Text)
            ' Falls back to the item-level answer fields when the correct option's code and text
            ' do not normalize to a value.
            If answerValue.Length = 0 Then answerValue = NormalizeTrueFalseOptionValue(item.AnswerCode, item.AnswerText)
            If answerValue.Length = 0 Then Throw New InvalidOperationException("True/False options are inconsistent.")
            Return answerValue
        End If

        If item.TypeCode = "MultipleChoice" Then
            Dim currentRows = DataGridViewOptions.Rows.Cast(Of DataGridViewRow)().
                Where(Function(r) Not r.IsNewRow).
                ToList()
            Dim isDefaultOptionGrid = currentRows.All(Function(r) String.IsNullOrWhiteSpace(CellText(r, "OptionText")))
            Dim hasPartsContent = DataGridViewParts.Rows.Cast(Of DataGridViewRow)().
                Any(Function(r) Not r.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(CellText(r, "PartText")))

            ' The grid is replaced with the saved options only when every row has blank text and
            ' no part has text, so nothing the user typed is lost.
            If isDefaultOptionGrid AndAlso Not hasPartsContent Then
                DataGridViewOptions.Rows.Clear()
                For Each savedOption In item.Options
                    DataGridViewOptions.Rows.Add(savedOption.Number, savedOption.Code, savedOption.Text)
                Next
            ElseIf currentRows.Count < item.Options.Count Then
                ' Adds only the saved options past the current row count and leaves the earlier
                ' rows untouched. With 4 rows and 5 saved options, only option 5 is added,
                ' numbered 5.
                For i As Integer = currentRows.Count To item.Options.Count - 1
                    Dim savedOption = item.Options(i)
                    Dim optionCode = savedOption.Code
                    ' Codes are compared without regard to case. A clash stops the insertion
                    ' instead of creating two rows with the same code.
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
            ' The answer is found by position, not by code. The index of the correct saved option
            ' picks the grid row, so when the grid was kept, the code returned is the grid's code
            ' at that position. For example, if saved option 3 is correct, the third grid row's
            ' OptionCode is returned.
            Dim correctIndex = item.Options.FindIndex(Function(optionItem) optionItem.IsCorrect)
            If correctIndex < 0 OrElse correctIndex >= rows.Count Then
                Throw New InvalidOperationException("Unable to identify the item answer.")
            End If
            Return CellText(rows(correctIndex), "OptionCode")
        End If

        If item.TypeCode = "WordBank" OrElse item.TypeCode = "Matching" Then
            If String.IsNullOrWhiteSpace(answer.Text) Then Throw New InvalidOperationException("The answer text is empty.")

            ' The text must match exactly, case included. Scanning stops at the first match, and
            ' only blank rows seen before it are remembered.
            Dim existing As DataGridViewRow = Nothing
            Dim blank As DataGridViewRow = Nothing
            For Each row As DataGridViewRow In DataGridViewOptions.Rows
                If row.IsNewRow Then Continue For
                If String.Equals(CellText(row, "OptionText"), answer.Text, StringComparison.Ordinal) Then
                    existing = row
                    Exit For
                End If
                If blank Is Nothing AndAlso String.IsNullOrWhiteSpace(CellText(row, "OptionText")) Then blank = row
            Next

            ' A blank row is reused and keeps its number and code. Only its text is filled in.
            If existing Is Nothing AndAlso blank IsNot Nothing Then
                existing = blank
                existing.Cells("OptionText").Value = answer.Text
            End If

            If existing Is Nothing Then
                ' The new number is one past the highest numeric OptionNumber, and at least 1.
                ' Numbers 1, 2 and 5 give 6. Non-numeric cells are ignored.
                Dim nextNumber = 1
                For Each row As DataGridViewRow In DataGridViewOptions.Rows
                    If row.IsNewRow Then Continue For
                    Dim parsedNumber As Integer
                    If Integer.TryParse(CellText(row, "OptionNumber"), parsedNumber) Then
                        nextNumber = Math.Max(nextNumber, parsedNumber + 1)
                    End If
                Next

                Dim internalCode = If(item.TypeCode = "WordBank",
                                      BuildWordBankInternalCode(nextNumber),
                                      UniqueMatchingCode(nextNumber))
                Dim rowIndex = DataGridViewOptions.Rows.Add(nextNumber, internalCode, answer.Text)
                existing = DataGridViewOptions.Rows(rowIndex)
            End If

            ' WordBank answers refer to the option number, while Matching answers refer to the
            ' option code.
            Return If(item.TypeCode = "WordBank", CellText(existing, "OptionNumber"), CellText(existing, "OptionCode"))
        End If

        Throw New InvalidOperationException("Unsupported item type.")
    End Function

    ''' <summary>
    ''' Picks the first letter from A to J that no row uses, ignoring case. After all ten are taken,
    ''' it counts up from nextNumber to the first unused numeric code. With A to J and "6" taken and
    ''' nextNumber 6, the result is "7".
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

    Private Sub ButtonImportSavedItems_Click(sender As Object, e As EventArgs)
        Try
            ' The count comes from the store. Any failure is shown as a warning and the list is
            ' not refreshed.
            Dim importedItemCount = OMRReusableQuestionItemStore.ImportOldQuestions()
            RefreshSavedItems()
            MessageBox.Show(OMRMessageBoxText.F("M093", "Imported {0} new items without changing existing questions.",
                                                importedItemCount.ToString(CultureInfo.CurrentCulture)),
                            OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, OMRMessageBoxText.T("M094", "Item Bank"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ButtonNewSavedItem_Click(sender As Object, e As EventArgs)
        Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        Dim typeCode = GetSelectedLookupValue(ComboBoxQuestionType)
        ' Only these four types can be created here. Any other type, Essay included, gets the
        ' prompt.
        If String.IsNullOrWhiteSpace(subjectUid) OrElse Not {"TrueFalse", "MultipleChoice", "Matching", "WordBank"}.Contains(typeCode) Then
            MessageBox.Show(OMRMessageBoxText.T("M095", "Select a subject and supported question type first."),
                            OMRMessageBoxText.T("M094", "Item Bank"))
            Return
        End If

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
            If typeCode = "TrueFalse" Then
                layout.Controls.Add(trueFalseCombo, 0, 3)
            ElseIf typeCode = "MultipleChoice" Then
                Dim mcPanel As New Panel() With {.Dock = DockStyle.Fill}
                SendMessage(answerTextBox.Handle, &H1501, New IntPtr(1), "Correct answer code (matching an option)")
                ' Starts with four empty options, A to D, in code|text form.
                optionLinesTextBox.Text = "A|" & Environment.NewLine & "B|" & Environment.NewLine & "C|" & Environment.NewLine & "D|"
                optionLinesTextBox.Dock = DockStyle.Fill
                answerTextBox.Dock = DockStyle.Bottom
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
            itemForm.CancelButton = cancelButton

            AddHandler saveButton.Click,
                Sub(controlSender, controlEventArgs)
                    Dim answerValue = answerTextBox.Text.Trim()
                    ' True/False statements go through StatementFromDisplayPrefix. Other types are
                    ' only trimmed.
                    Dim itemText = If(typeCode = "TrueFalse",
                                      OMRReusableQuestionItemStore.StatementFromDisplayPrefix(itemTextBox.Text),
                                      itemTextBox.Text.Trim())
                    ' The combo starts at index 0, so a True/False answer is always "T" or "F".
                    If typeCode = "TrueFalse" Then answerValue = trueFalseCombo.SelectedItem.ToString()
                    If typeCode = "MultipleChoice" Then
                        Dim parsedOptions As New List(Of OMRReusableQuestionItemStore.SavedOption)()
                        For Each line In optionLinesTextBox.Lines
                            If String.IsNullOrWhiteSpace(line) Then Continue For
                            ' Splits at the first "|" only, so the option text may itself contain
                            ' "|". Blank lines are skipped and do not use up a number.
                            Dim parts = line.Split({"|"c}, 2)
                            ' A line without "|" stops the save before anything is stored.
                            If parts.Length <> 2 Then Throw New Exception("Each option must use code|text.")
                            parsedOptions.Add(New OMRReusableQuestionItemStore.SavedOption(
                                parsedOptions.Count + 1, parts(0).Trim(), parts(1).Trim(), False))
                        Next
                        Dim saveOptions = New List(Of OMRReusableQuestionItemStore.SavedOption)()
                        For Each [option] In parsedOptions
                            ' An option is marked correct only when its code equals the trimmed
                            ' answer exactly, case included.
                            saveOptions.Add(New OMRReusableQuestionItemStore.SavedOption(
                                [option].Number, [option].Code, [option].Text, [option].Code = answerValue))
                        Next
                        OMRReusableQuestionItemStore.SaveItem(subjectUid, typeCode, itemText, saveOptions)
                    Else
                        OMRReusableQuestionItemStore.SaveItem(subjectUid, typeCode, itemText, answerValue)
                    End If
                    ' OK is set only after the save call has returned.
                    itemForm.DialogResult = DialogResult.OK
                    itemForm.Close()
                End Sub
            itemForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub OpenEssayItemBank(sender As Object, e As EventArgs)
        Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
        If String.IsNullOrWhiteSpace(subjectUid) Then
            MessageBox.Show(Me, "Select a subject first.", "Essay Items", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using bank As New FormEssayItemBank(subjectUid, True)
            If bank.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The editor must be in Essay mode before the paragraphs are added. Confirmation is
            ' asked only when a part already has text, and the default button is No.
            If Not String.Equals(GetSelectedLookupValue(ComboBoxQuestionType), "Essay", StringComparison.Ordinal) Then
                If DataGridViewParts.Rows.Cast(Of DataGridViewRow)().Any(Function(row) Not row.IsNewRow AndAlso Not String.IsNullOrWhiteSpace(CellText(row, "PartText"))) AndAlso
                   MessageBox.Show(Me, "Changing to Essay will clear the current unsaved part editor. Continue?",
                                   "Essay Items", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Return
                End If
                SelectLookup(ComboBoxQuestionType, "Essay")
            End If

            ' Numbering continues one past the highest numeric PartNumber.
            Dim partNumber = 1
            For Each row As DataGridViewRow In DataGridViewParts.Rows
                Dim number As Integer
                If Not row.IsNewRow AndAlso Integer.TryParse(CellText(row, "PartNumber"), number) Then partNumber = Math.Max(partNumber, number + 1)
            Next
            ' A first row with no text and no answer is treated as a placeholder. It is removed
            ' and numbering restarts at 1.
            If DataGridViewParts.Rows.Count > 0 Then
                Dim firstRow = DataGridViewParts.Rows(0)
                If Not firstRow.IsNewRow AndAlso String.IsNullOrWhiteSpace(CellText(firstRow, "PartText")) AndAlso String.IsNullOrWhiteSpace(CellText(firstRow, "CorrectAnswerText")) Then
                    DataGridViewParts.Rows.Remove(firstRow)
                    partNumber = 1
                End If
            End If
            For Each essayItem In bank.SelectedEssayItems
                ' Columns are number, text, an empty cell, model answer, and score as invariant
                ' text.
                DataGridViewParts.Rows.Add(partNumber, essayItem.Text, Nothing, essayItem.ModelAnswer, essayItem.MaxScore.ToString(CultureInfo.InvariantCulture))
                partNumber += 1
            Next
            ' Fills in a default title only when the question text is empty.
            If String.IsNullOrWhiteSpace(TextBoxQuestionText.Text) Then TextBoxQuestionText.Text = "Essay Questions"
            SetStatus("Added essay paragraphs to the editor. Review and click Save to create the final question.")
        End Using
    End Sub

    Private Sub ButtonImportJsonSavedItems_Click(sender As Object, e As EventArgs)
        Try
            Dim subjectUid = GetSelectedSubjectUid(ComboBoxSubject)
            If String.IsNullOrWhiteSpace(subjectUid) Then
                MessageBox.Show(Me, "Select a subject before importing JSON.", "Import JSON",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' A null result means nothing was imported, so the list is not refreshed.
            Dim result = OMRQuestionJsonImporter.ImportFromFile(Me, subjectUid, NumericDefaultScore.Value)
            If result Is Nothing Then Return
            RefreshSavedItems()
            ' The import only adds item bank entries. The editor's questions are not changed.
            SetStatus(String.Format(CultureInfo.CurrentCulture, "JSON import: {0} items added to the Item Bank; {1} duplicates skipped. No final questions were created.", result.SavedReusableParts, result.Duplicates))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Import JSON", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user review parsed True/False pairs, where the key is the statement and the value
    ''' is the answer. Every row starts selected, and the answer can be changed before saving.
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
                        ' Rows are always added with a Boolean in Selected, so CBool does not see
                        ' an empty cell here.
                        If row.IsNewRow OrElse Not CBool(row.Cells("Selected").Value) Then Continue For
                        ' The answer is stored as the text "True" or "False", not the "T"/"F" used
                        ' by the add dialog. No options are attached.
                        stagingItems.Add(New OMRReusableQuestionItemStore.StagingItem(subjectUid, "TrueFalse",
                                            OMRReusableQuestionItemStore.StatementFromDisplayPrefix(CellText(row, "Statement")),
                                            CellText(row, "Correct"), New List(Of OMRReusableQuestionItemStore.SavedOption)()))
                    Next
                    ' All selected rows go to the store in one call. If nothing is selected, the
                    ' list is empty.
                    OMRReusableQuestionItemStore.SaveItems(stagingItems)
                    dialog.DialogResult = DialogResult.OK
                    dialog.Close()
                End Sub
            dialog.ShowDialog(Me)
        End Using
    End Sub

End Class
