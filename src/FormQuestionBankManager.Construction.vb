' Builds the question bank manager window in code: a toolbar, a search and filter panel, a split
' area holding the question list and the editor, and a status bar, and attaches their event
' handlers. A set of tracking handlers records the last text box or grid cell the user worked in,
' with its caret and selection, in shared fields. The Symbols button reads those fields and
' inserts what the user picks into that spot, or into the question text box if nothing was
' recorded. A true/false import routine first checks every selected row of a preview grid. Only if
' all rows pass does it save each statement as a standalone item with T and F options, counting
' new items and existing ones separately.
Option Strict On
Option Explicit On

Imports Microsoft.Data.Sqlite
Imports System.Text.Json

Partial Public Class FormQuestionBankManager
    Inherits Form

    ''' <summary>
    ''' Runs in two phases. The first Try only validates and collects rows, and any problem shows a
    ''' warning and returns before anything is saved. The second phase saves items one at a time. If
    ''' it fails partway, the items saved so far stay in the store and the preview dialog stays
    ''' open. The dialog closes with OK only when every save completes.
    ''' </summary>
    Private Sub ImportSelectedTrueFalseRows(preview As Form, grid As DataGridView, subjectUid As String)
        Dim selectedItems As New List(Of KeyValuePair(Of String, Boolean))()
        Try
            ' Commits a pending cell edit so the values read below match what is on screen; if the
            ' grid refuses the commit, the import is refused too.
            If Not grid.EndEdit() Then
                Throw New InvalidOperationException("Finish editing the answer before importing.")
            End If
            ' Statements are trimmed, then compared ignoring case, and the first one wins.
            ' Selecting "Sky is blue" (True) and "sky is blue" (False) keeps only the True row,
            ' and the dropped row is not reported.
            Dim unique As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each row As DataGridViewRow In grid.Rows
                ' A Selected cell with no value counts as unchecked.
                If Convert.ToBoolean(If(row.Cells("Selected").Value, False)) Then
                    Dim statement As String = Convert.ToString(row.Cells("Statement").Value, Globalization.CultureInfo.CurrentCulture)
                    statement = If(statement, String.Empty).Trim()
                    Dim correct As String = Convert.ToString(row.Cells("Correct").Value, Globalization.CultureInfo.InvariantCulture)
                    If String.IsNullOrWhiteSpace(statement) Then Throw New InvalidOperationException("A selected statement is empty.")
                    ' Only the exact texts "True" and "False" are accepted; any other value,
                    ' including an empty cell, stops the whole import.
                    If correct <> "True" AndAlso correct <> "False" Then Throw New InvalidOperationException("A selected correct answer is invalid.")
                    If unique.Add(statement) Then selectedItems.Add(New KeyValuePair(Of String, Boolean)(statement, correct = "True"))
                End If
            Next
            ' Finding no selected rows is reported as a prompt, not as an error, and the dialog
            ' stays open.
            If selectedItems.Count = 0 Then
                MessageBox.Show(preview, "Select at least one item.", "Import JSON")
                Return
            End If
        Catch ex As Exception
            MessageBox.Show(preview, ex.Message, "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        Dim importedCount As Integer = 0
        Dim skippedDuplicates As Integer = 0

        Try
            For Each item In selectedItems
                Dim answerCode As String = If(item.Value, "T", "F")
                ' The score is taken from the editor's default score control at import time, and
                ' AnswerText repeats the single-letter code.
                Dim saved As New OMRReusableQuestionItemStore.SavedItem() With {.SubjectUid = subjectUid, .TypeCode = "TrueFalse", .Text = item.Key, .Score = NumericDefaultScore.Value, .AnswerCode = answerCode, .AnswerText = answerCode}

                ' Adds exactly two options, numbered 1 and 2 from the growing Options count, T
                ' first and then F, and flags the one equal to the answer code.
                For Each code In {"T", "F"}
                    saved.Options.Add(New OMRReusableQuestionItemStore.SavedOption() With {.Number = saved.Options.Count + 1, .Code = code, .Text = code, .IsCorrect = String.Equals(code, answerCode, StringComparison.Ordinal)})
                Next

                ' A result of zero or less from SaveStandalone counts as an item that already
                ' exists, and the summary reports it that way.
                If OMRReusableQuestionItemStore.SaveStandalone(saved) > 0 Then
                    importedCount += 1
                Else
                    skippedDuplicates += 1
                End If
            Next

            RefreshSavedItems()
            MessageBox.Show(preview, "Imported: " & importedCount.ToString(Globalization.CultureInfo.CurrentCulture) & Environment.NewLine & "Already existing: " & skippedDuplicates.ToString(Globalization.CultureInfo.CurrentCulture), "Import Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            preview.DialogResult = DialogResult.OK
            preview.Close()
        Catch ex As Exception
            ' The list is refreshed on failure as well, so items saved before the error appear in
            ' it.
            RefreshSavedItems()
            MessageBox.Show(preview, "Import stopped: " & ex.Message & Environment.NewLine & "Items saved before the error: " & importedCount.ToString(Globalization.CultureInfo.CurrentCulture), "Import Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private WithEvents ListViewSavedItems As New ListView()
    Private WithEvents TextBoxItemFilter As New TextBox()
    Private WithEvents ButtonNewSavedItem As New Button(), ButtonImportSavedItems As New Button(), ButtonImportJsonSavedItems As New Button()
    Private WithEvents ButtonInsertSavedItem As New Button(), ButtonDeleteSavedItem As New Button(), ButtonDeleteAllSavedItems As New Button()
    Private WithEvents ButtonEssayItems As New Button()
    Private WithEvents ButtonEditPartChoices As New Button()
    Private ReadOnly _savedItems As New List(Of OMRReusableQuestionItemStore.SavedItem)()

    Private WithEvents ButtonQuestionSymbols As New Button()
    Private WithEvents ButtonSubjectsManager As New Button(), ButtonExamQuestionBlocks As New Button(), ButtonExamSheetVersions As New Button()

    ''' <summary>
    ''' Every handler attached here writes the shared tracking fields. Leave is included because
    ''' clicking the Symbols toolbar button takes focus away from the box, and the caret recorded at
    ''' that moment is the one the insertion uses.
    ''' </summary>
    Private Sub InitializeQuestionSymbolTracking()
        For Each box As TextBoxBase In {TextBoxQuestionText, TextBoxNotes}
            AddHandler box.Enter, AddressOf QuestionSymbolTextPositionChanged
            AddHandler box.KeyUp, AddressOf QuestionSymbolTextPositionChanged
            AddHandler box.MouseUp, AddressOf QuestionSymbolTextPositionChanged
            AddHandler box.Leave, AddressOf QuestionSymbolTextPositionChanged
        Next

        AddHandler DataGridViewOptions.CellEnter, AddressOf QuestionSymbolGridCellEntered
        AddHandler DataGridViewParts.CellEnter, AddressOf QuestionSymbolGridCellEntered
        AddHandler DataGridViewOptions.EditingControlShowing, AddressOf QuestionSymbolGridEditingControlShowing
        AddHandler DataGridViewParts.EditingControlShowing, AddressOf QuestionSymbolGridEditingControlShowing
    End Sub

    Private Sub QuestionSymbolTextPositionChanged(sender As Object, e As EventArgs)
        Dim box = TryCast(sender, TextBoxBase)
        ' A read-only box is ignored, so the previously recorded target stays in effect.
        If box Is Nothing OrElse box.IsDisposed OrElse box.ReadOnly Then Return
        _questionSymbolTextTarget = box
        ' Choosing a text box clears any grid target, so at most one kind of target is recorded at
        ' a time.
        _questionSymbolGridTarget = Nothing
        _questionSymbolCaret = box.SelectionStart
        _questionSymbolSelectionLength = box.SelectionLength
    End Sub

    ''' <summary>
    ''' Only the four named text columns accept symbols. A null grid or an out-of-range column index
    ''' gives False.
    ''' </summary>
    Private Shared Function IsQuestionSymbolCell(grid As DataGridView, columnIndex As Integer) As Boolean
        If grid Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= grid.Columns.Count Then Return False
        Dim columnName = grid.Columns(columnIndex).Name
        Return String.Equals(columnName, "PartText", StringComparison.Ordinal) OrElse
               String.Equals(columnName, "CorrectAnswerText", StringComparison.Ordinal) OrElse
               String.Equals(columnName, "OptionText", StringComparison.Ordinal) OrElse
               String.Equals(columnName, "OptionCode", StringComparison.Ordinal)
    End Function

    Private Sub QuestionSymbolGridCellEntered(sender As Object, e As DataGridViewCellEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse e.RowIndex < 0 OrElse Not IsQuestionSymbolCell(grid, e.ColumnIndex) Then Return
        _questionSymbolTextTarget = Nothing
        _questionSymbolGridTarget = grid
        _questionSymbolGridRow = e.RowIndex
        _questionSymbolGridColumn = e.ColumnIndex
        ' A caret of -1 means no position is known in this cell yet, and the insertion then
        ' appends to the end of the cell text.
        _questionSymbolCaret = -1
        _questionSymbolSelectionLength = 0
    End Sub

    Private Sub QuestionSymbolGridEditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Dim grid = TryCast(sender, DataGridView)
        If grid Is Nothing OrElse grid.CurrentCell Is Nothing OrElse Not IsQuestionSymbolCell(grid, grid.CurrentCell.ColumnIndex) Then Return
        ' The previous editor's caret handlers are removed before new ones are added, so an
        ' editing control the grid hands out again does not get the same handler twice.
        If _questionSymbolGridEditor IsNot Nothing Then
            RemoveHandler _questionSymbolGridEditor.KeyUp, AddressOf QuestionSymbolGridEditorCaretChanged
            RemoveHandler _questionSymbolGridEditor.MouseUp, AddressOf QuestionSymbolGridEditorCaretChanged
            RemoveHandler _questionSymbolGridEditor.Leave, AddressOf QuestionSymbolGridEditorCaretChanged
        End If
        _questionSymbolGridEditor = TryCast(e.Control, TextBoxBase)
        ' Editors that are not text boxes, such as combo box cells, stop here after the old
        ' handlers are removed, and the row and column recorded by CellEnter stay in place.
        If _questionSymbolGridEditor Is Nothing Then Return
        _questionSymbolTextTarget = Nothing
        _questionSymbolGridTarget = grid
        _questionSymbolGridRow = grid.CurrentCell.RowIndex
        _questionSymbolGridColumn = grid.CurrentCell.ColumnIndex
        AddHandler _questionSymbolGridEditor.KeyUp, AddressOf QuestionSymbolGridEditorCaretChanged
        AddHandler _questionSymbolGridEditor.MouseUp, AddressOf QuestionSymbolGridEditorCaretChanged
        AddHandler _questionSymbolGridEditor.Leave, AddressOf QuestionSymbolGridEditorCaretChanged
        ' Reads the new editor's caret straight away, so the position is known even before the
        ' user presses a key or clicks.
        QuestionSymbolGridEditorCaretChanged(_questionSymbolGridEditor, EventArgs.Empty)
    End Sub

    Private Sub QuestionSymbolGridEditorCaretChanged(sender As Object, e As EventArgs)
        Dim box = TryCast(sender, TextBoxBase)
        If box Is Nothing OrElse _questionSymbolGridTarget Is Nothing Then Return
        Dim current As DataGridViewCell = _questionSymbolGridTarget.CurrentCell
        ' Events from an editor whose cell is no longer the tracked one are ignored, so they
        ' cannot overwrite the caret recorded for another cell.
        If current Is Nothing OrElse current.RowIndex <> _questionSymbolGridRow OrElse current.ColumnIndex <> _questionSymbolGridColumn Then Return
        _questionSymbolCaret = box.SelectionStart
        _questionSymbolSelectionLength = box.SelectionLength
    End Sub

    ''' <summary>
    ''' Starts from the recorded fields, then replaces the caret with a live reading where the
    ''' target control can still give one. The picker dialog opens only after this, because while it
    ''' is shown the live caret cannot be read.
    ''' </summary>
    Private Sub ButtonQuestionSymbols_Click(sender As Object, e As EventArgs)
        Dim textTarget As TextBoxBase = _questionSymbolTextTarget
        Dim gridTarget As DataGridView = _questionSymbolGridTarget
        Dim rowIndex As Integer = _questionSymbolGridRow
        Dim columnIndex As Integer = _questionSymbolGridColumn
        Dim caret As Integer = _questionSymbolCaret
        Dim selectionLength As Integer = _questionSymbolSelectionLength

        If textTarget IsNot Nothing AndAlso Not textTarget.IsDisposed Then
            caret = textTarget.SelectionStart
            selectionLength = textTarget.SelectionLength
        ElseIf gridTarget IsNot Nothing AndAlso Not gridTarget.IsDisposed AndAlso gridTarget.IsCurrentCellInEditMode AndAlso gridTarget.CurrentCell IsNot Nothing AndAlso gridTarget.CurrentCell.RowIndex = rowIndex AndAlso gridTarget.CurrentCell.ColumnIndex = columnIndex Then
            Dim editor = TryCast(gridTarget.EditingControl, TextBoxBase)
            If editor IsNot Nothing Then
                caret = editor.SelectionStart
                selectionLength = editor.SelectionLength
            End If
        End If

        ' With nothing recorded, the question text box at its current selection is the target.
        If textTarget Is Nothing AndAlso gridTarget Is Nothing Then
            textTarget = TextBoxQuestionText
            caret = textTarget.SelectionStart
            selectionLength = textTarget.SelectionLength
        End If

        Dim symbols As String = String.Empty
        Using picker As New FormOMRSymbolPicker()
            picker.PrepareForQuestionBank()
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            symbols = picker.SelectedSymbols
        End Using

        ' If the picker is cancelled or returns nothing, nothing is changed.
        If String.IsNullOrEmpty(symbols) Then Return

        If textTarget IsNot Nothing AndAlso Not textTarget.IsDisposed AndAlso Not textTarget.ReadOnly Then
            textTarget.Focus()
            Dim currentText As String = textTarget.Text
            ' The clamping handles text that changed while the picker was open. With text "abc", a
            ' caret of 5 and a selection of 2, the caret becomes 3 and the selection 0, so the
            ' symbols are added to the end.
            caret = Math.Max(0, Math.Min(caret, currentText.Length))
            selectionLength = Math.Max(0, Math.Min(selectionLength, currentText.Length - caret))
            textTarget.Select(caret, selectionLength)
            ' Replaces the selected range, then puts the caret just after the inserted symbols.
            textTarget.SelectedText = symbols
            textTarget.Select(caret + symbols.Length, 0)
            Return
        End If

        ' For a grid target, the row must still exist and the column must still be a symbol
        ' column.
        If gridTarget Is Nothing OrElse gridTarget.IsDisposed OrElse rowIndex < 0 OrElse rowIndex >= gridTarget.Rows.Count OrElse Not IsQuestionSymbolCell(gridTarget, columnIndex) Then Return
        ' Commits the open editor so that cell.Value holds the typed text before it is spliced.
        ' The row count is checked again after the commit, before the row is looked up by index.
        If gridTarget.IsCurrentCellInEditMode Then gridTarget.EndEdit()
        If rowIndex >= gridTarget.Rows.Count Then Return

        Dim cell As DataGridViewCell = gridTarget.Rows(rowIndex).Cells(columnIndex)
        If cell.ReadOnly Then Return

        Dim cellText As String = Convert.ToString(cell.Value, Globalization.CultureInfo.CurrentCulture)
        If cellText Is Nothing Then cellText = String.Empty
        ' With a caret of -1, a cell holding "x=1" gets caret 3, so the symbols are added after
        ' the existing text.
        If caret < 0 Then caret = cellText.Length
        caret = Math.Max(0, Math.Min(caret, cellText.Length))
        selectionLength = Math.Max(0, Math.Min(selectionLength, cellText.Length - caret))
        ' Splices the symbols over the selected range. With "abcd", caret 1, selection 2 and
        ' symbols "π", the result is "a" + "π" + "d" = "aπd".
        cell.Value = cellText.Substring(0, caret) & symbols & cellText.Substring(caret + selectionLength)
        gridTarget.CurrentCell = cell
        gridTarget.Focus()
        ' Reopens editing and places the caret after the inserted symbols, limited to the editor's
        ' text length.
        If gridTarget.BeginEdit(True) Then
            Dim cellEditor = TryCast(gridTarget.EditingControl, TextBoxBase)
            If cellEditor IsNot Nothing Then
                cellEditor.Select(Math.Min(caret + symbols.Length, cellEditor.TextLength), 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' These fields are written by the tracking handlers and read by ButtonQuestionSymbols_Click. A
    ''' row or column of -1 means no grid cell has been recorded.
    ''' </summary>
    Private _questionSymbolTextTarget As TextBoxBase
    Private _questionSymbolGridTarget As DataGridView
    ''' <summary>
    ''' The text box editor that currently has the caret handlers attached, kept so they can be
    ''' removed when the grid shows another editor.
    ''' </summary>
    Private _questionSymbolGridEditor As TextBoxBase
    Private _questionSymbolGridRow As Integer = -1
    Private _questionSymbolGridColumn As Integer = -1
    Private _questionSymbolCaret As Integer = -1
    Private _questionSymbolSelectionLength As Integer = 0

    Private WithEvents ButtonNewQuestion As New Button(), ButtonSaveQuestion As New Button(), ButtonDeleteQuestion As New Button()
    Private WithEvents ButtonDeleteAllQuestions As New Button(), ButtonRefresh As New Button(), ButtonCloseWindow As New Button()
    Private WithEvents TextBoxSearch As New TextBox(), ComboBoxSearchSubject As New ComboBox(), ComboBoxSearchType As New ComboBox()
    Private WithEvents ComboBoxSearchDifficulty As New ComboBox(), ButtonClearSearch As New Button(), ListViewQuestions As New ListView()
    Private WithEvents NumericBankQuestionNumber As New NumericUpDown(), ComboBoxSubject As New ComboBox(), ComboBoxQuestionType As New ComboBox(), ComboBoxDifficulty As New ComboBox()
    Private WithEvents NumericDefaultScore As New NumericUpDown(), ComboBoxStatus As New ComboBox(), CheckBoxQuestionDate As New CheckBox(), DateTimeQuestionDate As New DateTimePicker()
    Private WithEvents TextBoxQuestionText As New TextBox(), DataGridViewOptions As New DataGridView(), DataGridViewParts As New DataGridView(), ButtonAddOption As New Button()
    Private WithEvents ButtonRemoveOption As New Button(), ButtonAddPart As New Button(), ButtonRemovePart As New Button(), TextBoxAnswerMapTagPreview As New TextBox()
    Private WithEvents ComboBoxUsagePolicy As New ComboBox(), CheckBoxValidFrom As New CheckBox(), DateTimeValidFrom As New DateTimePicker(), CheckBoxValidUntil As New CheckBox()
    Private WithEvents DateTimeValidUntil As New DateTimePicker(), TextBoxAcademicYear As New TextBox(), TextBoxTermName As New TextBox(), TextBoxPeriodName As New TextBox()
    Private WithEvents ButtonAddAllowedPeriod As New Button(), ButtonRemoveAllowedPeriod As New Button(), DataGridViewAllowedPeriods As New DataGridView()
    Private WithEvents TextBoxNotes As New TextBox(), LabelStatus As New Label()

    Private _currentQuestionId As Integer = 0 : Private _loadingEditor As Boolean = False : Private _loadingQuestionList As Boolean = False : Private _defaultsSaveTimer As New Timer() With {.Interval = 600}
    ''' <summary>
    ''' Keys are subject UIDs, matched without regard to case.
    ''' </summary>
    Private ReadOnly _subjectNameByUid As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _lastValidSubjectUid As String = String.Empty : Private _handlingCustomSubject As Boolean = False : Private _activeEditorTypeCode As String = String.Empty

    Public Sub New()
        InitializeRuntimeForm()
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: the window sits centered on its parent, uses right-to-left
    ''' layout, and has a minimum size of 1120 by 720. Loading data waits for the Load event, which
    ''' is attached last.
    ''' </summary>
    Private Sub InitializeRuntimeForm()
        Text = QbText("Text", "Question Bank Management")
        MyBase.StartPosition = FormStartPosition.CenterParent
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        RightToLeftLayout = True
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        MinimumSize = New Size(1120, 720)
        MyBase.Size = New Size(1380, 850)
        BackColor = Color.FromArgb(242, 242, 242)
        BuildToolbar()
        BuildSearchPanel()
        BuildMainArea()
        ' Attaches caret tracking to the question text box, the notes box and the options and
        ' parts grids.
        InitializeQuestionSymbolTracking()
        BuildStatusBar()
        AddHandler MyBase.Load, AddressOf FormQuestionBankManager_Load
    End Sub

    Private Sub BuildToolbar()
        Dim toolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 48,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(8, 7, 8, 5),
            .BackColor = Color.FromArgb(64, 64, 64)
        }
        ConfigureToolbarButton(ButtonNewQuestion, QbText("ButtonNewQuestion", "New Question"), 105)
        ConfigureToolbarButton(ButtonQuestionSymbols, QbText("ButtonQuestionSymbols", "😀 Symbols"), 110)
        ConfigureToolbarButton(ButtonSaveQuestion, QbText("ButtonSaveQuestion", "Save"), 90)
        ConfigureToolbarButton(ButtonDeleteQuestion, QbText("ButtonDeleteQuestion", "Delete"), 90)
        ConfigureToolbarButton(ButtonDeleteAllQuestions, QbText("ButtonDeleteAllQuestions", If(OMRLanguageBridge.CurrentLanguageCode.StartsWith("AR", StringComparison.OrdinalIgnoreCase), "Delete All", "Delete All")), 105)
        ConfigureToolbarButton(ButtonRefresh, QbText("ButtonRefresh", "Refresh"), 90)
        ConfigureToolbarButton(ButtonSubjectsManager, QbText("ButtonSubjectsManager", "Subjects"), 90)
        ConfigureToolbarButton(ButtonExamQuestionBlocks, QbText("ButtonExamQuestionBlocks", "Exam Blocks"), 105)
        ConfigureToolbarButton(ButtonExamSheetVersions, QbText("ButtonExamSheetVersions", "Sheet Versions"), 115)
        ConfigureToolbarButton(ButtonCloseWindow, QbText("ButtonCloseWindow", "Close"), 90)
        ' The buttons are added in a fixed order, and that order sets their position in the flow
        ' panel.
        toolbar.Controls.AddRange(New Control() {ButtonNewQuestion, ButtonQuestionSymbols, ButtonSaveQuestion, ButtonDeleteQuestion, ButtonDeleteAllQuestions, ButtonRefresh, ButtonSubjectsManager, ButtonExamQuestionBlocks, ButtonExamSheetVersions, ButtonCloseWindow})
        MyBase.Controls.Add(toolbar)
        AddHandler ButtonNewQuestion.Click, AddressOf ButtonNewQuestion_Click
        AddHandler ButtonQuestionSymbols.Click, AddressOf ButtonQuestionSymbols_Click
        AddHandler ButtonSaveQuestion.Click, AddressOf ButtonSaveQuestion_Click
        AddHandler ButtonDeleteQuestion.Click, AddressOf ButtonDeleteQuestion_Click
        AddHandler ButtonDeleteAllQuestions.Click, AddressOf ButtonDeleteAllQuestions_Click
        AddHandler ButtonRefresh.Click, AddressOf ButtonRefresh_Click
        AddHandler ButtonCloseWindow.Click, AddressOf ButtonCloseWindow_Click
        AddHandler ButtonSubjectsManager.Click, AddressOf ButtonSubjectsManager_Click
        AddHandler ButtonExamQuestionBlocks.Click, AddressOf ButtonExamQuestionBlocks_Click
        ' The sheet versions window is opened modally, and the Using block disposes it when it
        ' closes.
        AddHandler ButtonExamSheetVersions.Click, Sub()
                                                      Using versionsForm As New FormExamSheetVersionsManager()
                                                          versionsForm.ShowDialog(Me)
                                                      End Using
                                                  End Sub
    End Sub

    ''' <summary>
    ''' Gives every toolbar button the same look: height 32, flat style, white text and small side
    ''' margins.
    ''' </summary>
    Private Shared Sub ConfigureToolbarButton(button As Button, caption As String, width As Integer)
        button.Text = caption
        button.Width = width
        button.Height = 32
        button.Margin = New Padding(4, 0, 4, 0)
        button.FlatStyle = FlatStyle.Flat
        button.ForeColor = Color.White
        button.UseVisualStyleBackColor = True
    End Sub

    Private Sub BuildSearchPanel()
        ' Nine columns: label and control pairs in columns 0 to 7, and the clear button in column
        ' 8. Row 0 holds a title that spans all nine columns.
        Dim searchPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .ColumnCount = 9,
            .RowCount = 2,
            .Padding = New Padding(10, 7, 10, 7),
            .BackColor = Color.White
        }
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 55.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 55.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 55.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 60.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.0F))
        searchPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88.0F))
        searchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        searchPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))

        Dim titleLabel As New Label() With {.Text = QbText("SearchSectionTitle", "Search and Filter"), .Dock = DockStyle.Fill, .Font = New Font(Me.Font, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight}
        searchPanel.Controls.Add(titleLabel, 0, 0)
        searchPanel.SetColumnSpan(titleLabel, 9)

        searchPanel.Controls.Add(NewLabel(QbText("LabelSearch", "Search")), 0, 1)
        TextBoxSearch.Dock = DockStyle.Fill
        searchPanel.Controls.Add(TextBoxSearch, 1, 1)
        searchPanel.Controls.Add(NewLabel(QbText("LabelSubject", "Subject")), 2, 1)
        ConfigureDropDown(ComboBoxSearchSubject)
        searchPanel.Controls.Add(ComboBoxSearchSubject, 3, 1)
        searchPanel.Controls.Add(NewLabel(QbText("LabelType", "Type")), 4, 1)
        ConfigureDropDown(ComboBoxSearchType)
        searchPanel.Controls.Add(ComboBoxSearchType, 5, 1)
        searchPanel.Controls.Add(NewLabel(QbText("LabelDifficulty", "Difficulty")), 6, 1)
        ConfigureDropDown(ComboBoxSearchDifficulty)
        searchPanel.Controls.Add(ComboBoxSearchDifficulty, 7, 1)
        ButtonClearSearch.Text = QbText("ButtonClearSearch", "Clear Search")
        ButtonClearSearch.Dock = DockStyle.Fill
        searchPanel.Controls.Add(ButtonClearSearch, 8, 1)
        MyBase.Controls.Add(searchPanel)

        ' Every keystroke in the search box and every change of selection in the three combo boxes
        ' goes to the same SearchFilterChanged handler.
        AddHandler TextBoxSearch.TextChanged, AddressOf SearchFilterChanged
        AddHandler ComboBoxSearchSubject.SelectedIndexChanged, AddressOf SearchFilterChanged
        AddHandler ComboBoxSearchType.SelectedIndexChanged, AddressOf SearchFilterChanged
        AddHandler ComboBoxSearchDifficulty.SelectedIndexChanged, AddressOf SearchFilterChanged
        AddHandler ButtonClearSearch.Click, AddressOf ButtonClearSearch_Click
    End Sub

    Private Sub BuildMainArea()
        Dim mainSplit As New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .SplitterWidth = 6, .BackColor = Color.FromArgb(128, 128, 128)}
        ' The split is laid out again on every resize, and ApplyMainSplitLayout does nothing while
        ' the split is too narrow.
        AddHandler mainSplit.SizeChanged, AddressOf MainSplit_SizeChanged
        BuildQuestionList(mainSplit.Panel1)
        BuildEditor(mainSplit.Panel2)
        MyBase.Controls.Add(mainSplit)
        ' Brings the Fill-docked split to the front so it takes only the space left over by the
        ' controls docked to the top.
        mainSplit.BringToFront()
        ApplyMainSplitLayout(mainSplit)
    End Sub

    Private Sub MainSplit_SizeChanged(sender As Object, e As EventArgs)
        Dim mainSplit = TryCast(sender, SplitContainer)
        If mainSplit IsNot Nothing Then ApplyMainSplitLayout(mainSplit)
    End Sub

    ''' <summary>
    ''' Keeps the list panel between 520 and 650 pixels wide and leaves the editor at least 580.
    ''' With a client width of 1400 and a splitter of 6, the space left is 1400 - 6 - 580 = 814, so
    ''' the distance is 650. At 1200 it is 614. At 1106 it is 520.
    ''' </summary>
    Private Shared Sub ApplyMainSplitLayout(mainSplit As SplitContainer)
        If mainSplit Is Nothing OrElse mainSplit.IsDisposed Then Return
        ' The limit of 1100 equals the two minimum widths added together (520 + 580). Below it,
        ' the minimums and the splitter are left as they are.
        If mainSplit.ClientSize.Width - mainSplit.SplitterWidth < 1100 Then Return
        If mainSplit.Panel1MinSize <> 520 Then mainSplit.Panel1MinSize = 520
        If mainSplit.Panel2MinSize <> 580 Then mainSplit.Panel2MinSize = 580
        Dim available As Integer = mainSplit.ClientSize.Width - mainSplit.SplitterWidth - 580
        Dim distance As Integer = Math.Max(520, Math.Min(650, available))
        If mainSplit.SplitterDistance <> distance Then mainSplit.SplitterDistance = distance
    End Sub
End Class
