' Builds the availability section and status bar of the question bank form, fills the paired
' editor and search drop-downs with subjects, question types and difficulty levels, and rebuilds
' the question list from the search filters. On load the database is opened first, then the
' lookups, then the list and the editor, so every filter combo is populated before the first
' search reads it. Each search combo carries an extra "All" entry at index 0, while the editor
' subject combo ends with a "Custom…" action entry. The flags _loadingEditor,
' _handlingCustomSubject and _loadingQuestionList stop selection and refresh events from
' re-entering while code is changing the controls. _subjectNameByUid mirrors the subjects shown in
' the combos.
Imports System.Globalization

Partial Public Class FormQuestionBankManager
    Inherits Form

#Region "Layout — controls"

#End Region

#Region "Layout — UI construction (runs once)"
    ''' <summary>
    ''' Lays out a four-column grid where columns 0 and 2 hold 130-pixel captions and columns 1 and
    ''' 3 share the remaining width equally. The eight rows are five fixed 38-pixel input rows, the
    ''' 135-pixel period grid, a 28-pixel notes caption and the 135-pixel notes box. Event handlers
    ''' are attached at the end, so a second call would attach them twice.
    ''' </summary>
    Private Sub BuildAvailabilityTab(host As TableLayoutPanel)
        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .ColumnCount = 4,
            .RowCount = 8,
            .Padding = New Padding(14),
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Margin = New Padding(0, 0, 0, 8),
            .BackColor = Color.White}
        With table
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            ' The five 38-pixel rows cover rows 0 to 4: the policy, the two dates, year and term,
            ' period and buttons, and the grid title.
            For i = 0 To 4 : .RowStyles.Add(New RowStyle(SizeType.Absolute, 38)) : Next
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 135))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 135))
        End With

        ' Each item keeps a fixed Value code beside its localized Display text; LoadFixedLookups
        ' selects "AlwaysAllowed" by that code, so the codes here must not change.
        ConfigureDropDown(ComboBoxUsagePolicy)
        ComboBoxUsagePolicy.Items.AddRange(New Object() {
            New TextValueItem With {.Value = "AlwaysAllowed", .Display = QbText("UsagePolicy.AlwaysAllowed", "Always allowed")},
            New TextValueItem With {.Value = "AllowedPeriodsOnly", .Display = QbText("UsagePolicy.AllowedPeriodsOnly", "Selected periods only")},
            New TextValueItem With {.Value = "DateRangeOnly", .Display = QbText("UsagePolicy.DateRangeOnly", "Date range only")},
            New TextValueItem With {.Value = "PeriodAndDateRange", .Display = QbText("UsagePolicy.PeriodAndDateRange", "Period + date range")}})

        CheckBoxValidFrom.Text = QbText("CheckBoxValidFrom", "Available from")
        CheckBoxValidFrom.Dock = DockStyle.Fill
        DateTimeValidFrom.Format = DateTimePickerFormat.Short
        DateTimeValidFrom.Dock = DockStyle.Fill
        ' Both pickers start disabled; the CheckedChanged handlers attached below run
        ' UpdateValidFromState and UpdateValidUntilState whenever a box is toggled.
        DateTimeValidFrom.Enabled = False
        CheckBoxValidUntil.Text = QbText("CheckBoxValidUntil", "Available until")
        CheckBoxValidUntil.Dock = DockStyle.Fill
        DateTimeValidUntil.Format = DateTimePickerFormat.Short
        DateTimeValidUntil.Dock = DockStyle.Fill
        DateTimeValidUntil.Enabled = False

        With table
            .Controls.Add(NewLabel(QbText("LabelUsagePolicy", "Usage Policy")), 0, 0)
            .Controls.Add(ComboBoxUsagePolicy, 1, 0) : .SetColumnSpan(ComboBoxUsagePolicy, 3)
            .Controls.Add(CheckBoxValidFrom, 0, 1) : .Controls.Add(DateTimeValidFrom, 1, 1)
            .Controls.Add(CheckBoxValidUntil, 2, 1) : .Controls.Add(DateTimeValidUntil, 3, 1)
            .Controls.Add(NewLabel(QbText("LabelAcademicYear", "Academic Year")), 0, 2)
            TextBoxAcademicYear.Dock = DockStyle.Fill : .Controls.Add(TextBoxAcademicYear, 1, 2)
            .Controls.Add(NewLabel(QbText("LabelTermName", "Term")), 2, 2)
            TextBoxTermName.Dock = DockStyle.Fill : .Controls.Add(TextBoxTermName, 3, 2)
            .Controls.Add(NewLabel(QbText("LabelPeriodName", "Period")), 0, 3)
            TextBoxPeriodName.Dock = DockStyle.Fill : .Controls.Add(TextBoxPeriodName, 1, 3)

            ' Right-to-left flow pins the buttons to the right edge, so Add Period, added first,
            ' sits rightmost with Remove Period to its left.
            Dim periodButtons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            ButtonAddAllowedPeriod.Text = QbText("ButtonAddAllowedPeriod", "Add Period") : ButtonAddAllowedPeriod.Width = 105
            ButtonRemoveAllowedPeriod.Text = QbText("ButtonRemoveAllowedPeriod", "Remove Period") : ButtonRemoveAllowedPeriod.Width = 105
            periodButtons.Controls.Add(ButtonAddAllowedPeriod) : periodButtons.Controls.Add(ButtonRemoveAllowedPeriod)
            .Controls.Add(periodButtons, 2, 3) : .SetColumnSpan(periodButtons, 2)

            Dim labelAllowedPeriods As New Label With {
                .Text = QbText("AllowedPeriodsTitle", "Periods in which the question may be used"),
                .Dock = DockStyle.Fill,
                .Font = New Font(Font, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleRight}
            .Controls.Add(labelAllowedPeriods, 0, 4) : .SetColumnSpan(labelAllowedPeriods, 4)
            ' Passing False makes the grid read-only, with user row adding and deleting turned
            ' off, so the period rows cannot be typed in directly.
            ConfigureGrid(DataGridViewAllowedPeriods, False)
            DataGridViewAllowedPeriods.Dock = DockStyle.Fill
            DataGridViewAllowedPeriods.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            DataGridViewAllowedPeriods.MultiSelect = False
            DataGridViewAllowedPeriods.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "AcademicYear", .HeaderText = QbText("ColumnAcademicYear", "Academic Year"), .Width = 140})
            DataGridViewAllowedPeriods.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TermName", .HeaderText = QbText("ColumnTermName", "Term"), .Width = 150})
            DataGridViewAllowedPeriods.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "PeriodName", .HeaderText = QbText("ColumnPeriodName", "Period"), .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
            .Controls.Add(DataGridViewAllowedPeriods, 0, 5) : .SetColumnSpan(DataGridViewAllowedPeriods, 4)

            Dim labelNotes As New Label With {
                .Text = QbText("LabelNotes", "Notes"),
                .Dock = DockStyle.Fill,
                .Font = New Font(Font, FontStyle.Bold),
                .TextAlign = ContentAlignment.BottomRight}
            .Controls.Add(labelNotes, 0, 6) : .SetColumnSpan(labelNotes, 4)
            TextBoxNotes.Multiline = True : TextBoxNotes.ScrollBars = ScrollBars.Vertical : TextBoxNotes.Dock = DockStyle.Fill
            .Controls.Add(TextBoxNotes, 0, 7) : .SetColumnSpan(TextBoxNotes, 4)
        End With
        ' AddEditorSection places the finished table in the host under the section heading.
        AddEditorSection(host, QbText("SectionAvailability", "Period and Availability"), table)

        ' Lambdas are used because the two update methods take no sender or event arguments.
        AddHandler CheckBoxValidFrom.CheckedChanged, Sub() UpdateValidFromState()
        AddHandler CheckBoxValidUntil.CheckedChanged, Sub() UpdateValidUntilState()
        AddHandler ButtonAddAllowedPeriod.Click, AddressOf ButtonAddAllowedPeriod_Click
        AddHandler ButtonRemoveAllowedPeriod.Click, AddressOf ButtonRemoveAllowedPeriod_Click
    End Sub

    ''' <summary>
    ''' A 28-pixel grey strip docked to the bottom of the form holds LabelStatus, which fills it
    ''' with right-aligned text.
    ''' </summary>
    Private Sub BuildStatusBar()
        Dim statusPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 28, .BackColor = Color.FromArgb(230, 230, 230)}
        LabelStatus.Dock = DockStyle.Fill : LabelStatus.TextAlign = ContentAlignment.MiddleRight : LabelStatus.Padding = New Padding(8, 0, 8, 0)
        statusPanel.Controls.Add(LabelStatus) : Controls.Add(statusPanel)
    End Sub

    ''' <summary>
    ''' Captions are right-aligned with 4-pixel side padding, matching the right-aligned layout of
    ''' the editor tables.
    ''' </summary>
    Private Shared Function NewLabel(caption As String) As Label
        Return New Label With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(4, 0, 4, 0)}
    End Function

    Private Shared Sub ConfigureDropDown(combo As ComboBox)
        combo.DropDownStyle = ComboBoxStyle.DropDownList
        combo.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' The single editable flag sets row adding, row deleting and ReadOnly together, so a grid is
    ''' either fully editable or fully locked. Rows stay fixed at 28 pixels and headers at 30
    ''' pixels, because row and header resizing are both turned off.
    ''' </summary>
    Private Shared Sub ConfigureGrid(grid As DataGridView, editable As Boolean)
        grid.AllowUserToAddRows = editable : grid.AllowUserToDeleteRows = editable : grid.AllowUserToResizeRows = False
        grid.AutoGenerateColumns = False : grid.BackgroundColor = Color.White : grid.BorderStyle = BorderStyle.FixedSingle
        grid.RowHeadersVisible = False : grid.ReadOnly = Not editable : grid.EditMode = DataGridViewEditMode.EditOnEnter
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None : grid.RowTemplate.Height = 28 : grid.ColumnHeadersHeight = 30
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(226, 139, 239) : grid.DefaultCellStyle.SelectionForeColor = Color.Black
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(242, 242, 242)
    End Sub
#End Region

#Region "Layout — data loading"
    ''' <summary>
    ''' The connection is opened and disposed at once, so a database that cannot be opened fails
    ''' before any lookup is loaded. Any exception stops the rest of the chain and is shown in a
    ''' message box and in the status bar; the ready message is only set when every step succeeds.
    ''' </summary>
    Private Sub FormQuestionBankManager_Load(sender As Object, e As EventArgs)
        Try
            Using connection = QuestionBankRepository.OpenConnection()
            End Using
            ' The lookups must load before RefreshQuestionList, because the search reads the
            ' selected items of the search combos.
            LoadSubjects() : LoadQuestionTypes() : LoadDifficultyLevels() : LoadFixedLookups()
            RefreshQuestionList() : PrepareNewQuestion() : InitializeEditorDefaults() : RefreshSavedItems()
            SetStatus(QbText("StatusDatabaseReady", "QuestionBank.db is ready. You can add the first question."))
        Catch ex As Exception
            MessageBox.Show(ex.Message, QbText("ErrorQuestionBankTitle", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            SetStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uid of the trailing "Custom…" entry in the editor subject combo. It marks an action, not a
    ''' stored subject, so it is never recorded as the last valid subject.
    ''' </summary>
    Private Const CustomSubjectActionUid As String = "__OMR_CUSTOM_SUBJECT__"

    ''' <summary>
    ''' The editor combo gets the subjects followed by "Custom…", and the search combo gets "All"
    ''' (Uid "") followed by the same subjects. The same subject therefore sits one index higher in
    ''' the search combo, which AddNewSubjectToCombos depends on. _subjectNameByUid is rebuilt from
    ''' the same list.
    ''' </summary>
    Private Sub LoadSubjects()
        SubjectRepository.EnsureCommonSubjects()
        Dim subjects = SubjectRepository.GetActiveSubjects()
        _subjectNameByUid.Clear()
        ComboBoxSubject.Items.Clear()
        ComboBoxSearchSubject.Items.Clear()
        ComboBoxSearchSubject.Items.Add(New SubjectComboItem With {.Uid = "", .Name = QbText("All", "All")})
        For Each s In subjects
            Dim item As New SubjectComboItem With {.Uid = s.SubjectUID, .Name = s.SubjectName}
            _subjectNameByUid(s.SubjectUID) = s.SubjectName
            ComboBoxSubject.Items.Add(item)
            ComboBoxSearchSubject.Items.Add(New SubjectComboItem With {.Uid = s.SubjectUID, .Name = s.SubjectName})
        Next
        ComboBoxSubject.Items.Add(New SubjectComboItem With {.Uid = CustomSubjectActionUid, .Name = QbText("CustomSubject", "Custom…")})
        If ComboBoxSearchSubject.Items.Count > 0 Then ComboBoxSearchSubject.SelectedIndex = 0
        ' The first editor item is selected only when real subjects exist, so with no subjects the
        ' lone "Custom…" entry is never selected by code.
        If subjects.Count > 0 Then
            ComboBoxSubject.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Saved items are refreshed unless the editor is being loaded. Only a real subject Uid is
    ''' remembered, so picking "Custom…" leaves the previous subject in _lastValidSubjectUid for
    ''' restoring later.
    ''' </summary>
    Private Sub SubjectSelectionChanged(sender As Object, e As EventArgs)
        If Not _loadingEditor Then RefreshSavedItems()
        Dim item = TryCast(ComboBoxSubject.SelectedItem, SubjectComboItem)
        If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Uid) AndAlso
           Not String.Equals(item.Uid, CustomSubjectActionUid, StringComparison.Ordinal) Then
            _lastValidSubjectUid = item.Uid
        End If
    End Sub

    ''' <summary>
    ''' Handles a choice of the "Custom…" entry by asking for a subject name, reusing or creating
    ''' that subject and selecting it. Every other item returns at once. _handlingCustomSubject
    ''' blocks nested runs while this method changes the selection itself.
    ''' </summary>
    Private Sub SubjectSelectionCommitted(sender As Object, e As EventArgs)
        If _handlingCustomSubject OrElse _loadingEditor Then Return
        Dim item = TryCast(ComboBoxSubject.SelectedItem, SubjectComboItem)
        If item Is Nothing OrElse item.Uid <> CustomSubjectActionUid Then Return

        ' The combo now shows "Custom…", and SubjectSelectionChanged did not overwrite
        ' _lastValidSubjectUid, so this still holds the subject to return to.
        Dim previousUid = _lastValidSubjectUid
        _handlingCustomSubject = True
        Try
            ' InputBox returns an empty string on Cancel, so both Cancel and a blank entry restore
            ' the previous subject. The name is trimmed, so "  Art " is looked up as "Art".
            Dim requestedName = InputBox(QbText("CustomSubjectPrompt", "Enter the name of your new subject:"), QbText("CustomSubjectTitle", "Custom Subject"), String.Empty).Trim()
            If requestedName.Length = 0 Then
                RestoreSubjectAfterCustomCancel(previousUid)
                Return
            End If
            ' Matching ignores case, so typing "art" when "Art" exists reuses that subject instead
            ' of adding a second one. After AddSubject the list is queried again to obtain the Uid
            ' the repository assigned.
            Dim added = SubjectRepository.GetActiveSubjects().FirstOrDefault(Function(found) String.Equals(found.SubjectName, requestedName, StringComparison.OrdinalIgnoreCase))
            If added Is Nothing Then
                SubjectRepository.AddSubject(requestedName, Nothing, Nothing)
                added = SubjectRepository.GetActiveSubjects().FirstOrDefault(Function(found) String.Equals(found.SubjectName, requestedName, StringComparison.OrdinalIgnoreCase))
            End If
            ' The throw is caught below, which restores the previous subject and shows the
            ' message.
            If added Is Nothing Then Throw New InvalidOperationException("The new subject could not be loaded.")
            ' For a subject that already existed, its Uid is already in _subjectNameByUid, so
            ' AddNewSubjectToCombos adds nothing and only the selection changes.
            AddNewSubjectToCombos(added)
            SelectSubject(added.SubjectUID)
        Catch ex As Exception
            ' The selection is restored before the message is shown, so a failure never leaves
            ' "Custom…" selected.
            RestoreSubjectAfterCustomCancel(previousUid)
            MessageBox.Show(Me, ex.Message, QbText("ErrorQuestionBankTitle", "Question Bank"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The flag is cleared on every path, including the early Return for a blank name.
            _handlingCustomSubject = False
        End Try
    End Sub

    ''' <summary>
    ''' Falls back in order: the remembered subject, then the first item if at least one real
    ''' subject sits before "Custom…" (Count &gt; 1), otherwise no selection. With only "Custom…"
    ''' present, Count is 1 and SelectedIndex becomes -1.
    ''' </summary>
    Private Sub RestoreSubjectAfterCustomCancel(subjectUid As String)
        If Not String.IsNullOrWhiteSpace(subjectUid) Then
            SelectSubject(subjectUid)
        ElseIf ComboBoxSubject.Items.Count > 1 Then
            ComboBoxSubject.SelectedIndex = 0
        Else
            ComboBoxSubject.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Inserts the subject in case-insensitive ordinal name order. The loop stops at Count - 2 so
    ''' the trailing "Custom…" entry is never compared, and the default index Count - 1 puts a name
    ''' that sorts last just before "Custom…". Math.Max keeps the index at 0 for an empty combo.
    ''' Example: for [Art, Math, Custom…] and "Biology", i = 0 gives Art &lt; Biology and i = 1
    ''' gives Math &gt; Biology, so insertIndex is 1. The search combo receives it at 2, after
    ''' "All".
    ''' </summary>
    Private Sub AddNewSubjectToCombos(subject As SubjectRecord)
        ' A Uid already present means the subject is already listed, which prevents duplicate
        ' entries.
        If _subjectNameByUid.ContainsKey(subject.SubjectUID) Then Return
        Dim insertIndex = Math.Max(0, ComboBoxSubject.Items.Count - 1)
        For i = 0 To ComboBoxSubject.Items.Count - 2
            Dim existing = TryCast(ComboBoxSubject.Items(i), SubjectComboItem)
            If existing IsNot Nothing AndAlso String.Compare(existing.Name, subject.SubjectName, StringComparison.OrdinalIgnoreCase) > 0 Then
                insertIndex = i : Exit For
            End If
        Next
        ComboBoxSubject.Items.Insert(insertIndex, New SubjectComboItem With {.Uid = subject.SubjectUID, .Name = subject.SubjectName})
        ComboBoxSearchSubject.Items.Insert(insertIndex + 1, New SubjectComboItem With {.Uid = subject.SubjectUID, .Name = subject.SubjectName})
        _subjectNameByUid(subject.SubjectUID) = subject.SubjectName
    End Sub


    ''' <summary>
    ''' Only types accepted by IsVisibleQuestionBankType are listed. Each combo gets its own
    ''' LookupItem copy with a translated Display and the Supports flags copied over. The search
    ''' "All" entry has an empty Value.
    ''' </summary>
    Private Sub LoadQuestionTypes()
        Dim questionTypes = QuestionBankRepository.GetQuestionTypes()
        ComboBoxQuestionType.Items.Clear() : ComboBoxSearchType.Items.Clear()
        ComboBoxSearchType.Items.Add(New QuestionBankRepository.LookupItem With {.Value = "", .Display = QbText("All", "All")})
        For Each item In questionTypes
            If IsVisibleQuestionBankType(item.Value) Then
                ComboBoxQuestionType.Items.Add(New QuestionBankRepository.LookupItem With {.Value = item.Value, .Display = TranslateQuestionTypeName(item.Value, item.Display), .SupportsOptions = item.SupportsOptions, .SupportsMultipleCorrect = item.SupportsMultipleCorrect, .SupportsTextAnswer = item.SupportsTextAnswer})
                ComboBoxSearchType.Items.Add(New QuestionBankRepository.LookupItem With {.Value = item.Value, .Display = TranslateQuestionTypeName(item.Value, item.Display), .SupportsOptions = item.SupportsOptions, .SupportsMultipleCorrect = item.SupportsMultipleCorrect, .SupportsTextAnswer = item.SupportsTextAnswer})
            End If
        Next
        If ComboBoxSearchType.Items.Count > 0 Then ComboBoxSearchType.SelectedIndex = 0
        If ComboBoxQuestionType.Items.Count > 0 Then ComboBoxQuestionType.SelectedIndex = 0
    End Sub

    Private Sub LoadDifficultyLevels()
        Dim levels = QuestionBankRepository.GetDifficultyLevels()
        ComboBoxDifficulty.Items.Clear() : ComboBoxSearchDifficulty.Items.Clear()
        ' The "All" entry uses Level 0, which RefreshQuestionList treats as "no difficulty filter"
        ' because it filters only on levels above 0.
        ComboBoxSearchDifficulty.Items.Add(New QuestionBankRepository.DifficultyItem With {.Level = 0, .Display = QbText("All", "All")})
        For Each item In levels
            ComboBoxDifficulty.Items.Add(New QuestionBankRepository.DifficultyItem With {.Level = item.Level, .Display = TranslateDifficultyName(item.Level, item.Display)})
            ComboBoxSearchDifficulty.Items.Add(New QuestionBankRepository.DifficultyItem With {.Level = item.Level, .Display = TranslateDifficultyName(item.Level, item.Display)})
        Next
        If ComboBoxSearchDifficulty.Items.Count > 0 Then ComboBoxSearchDifficulty.SelectedIndex = 0
        ' The editor difficulty defaults to level 3, while the search combo defaults to "All".
        SelectDifficulty(3)
    End Sub

    Private Sub LoadFixedLookups()
        ' Both combos are selected by stored value code rather than display text, so the choice
        ' holds in any language.
        SelectTextValue(ComboBoxStatus, "Ready")
        SelectTextValue(ComboBoxUsagePolicy, "AlwaysAllowed")
    End Sub
#End Region

#Region "Layout — list population"
    ''' <summary>
    ''' Rebuilds the list from the current text, subject, type and difficulty filters. If
    ''' selectQuestionId matches a returned question, that row is selected, focused and scrolled
    ''' into view; otherwise the selection is cleared. _loadingQuestionList ignores nested calls
    ''' made while the list is changing and is reset in Finally even when the search throws.
    ''' </summary>
    Private Sub RefreshQuestionList(Optional selectQuestionId As Integer = 0)
        ' Guard against re-entrancy.
        If _loadingQuestionList Then Exit Sub
        _loadingQuestionList = True
        Try
            Dim searchSubjectUid = GetSelectedSubjectUid(ComboBoxSearchSubject)
            Dim searchTypeCode = GetSelectedLookupValue(ComboBoxSearchType)
            Dim searchDifficulty As Integer? = Nothing
            Dim difficultyFilter = TryCast(ComboBoxSearchDifficulty.SelectedItem, QuestionBankRepository.DifficultyItem)
            ' Nothing means no difficulty filter. Both "All" (Level 0) and an empty selection lead
            ' here.
            If difficultyFilter IsNot Nothing AndAlso difficultyFilter.Level > 0 Then searchDifficulty = difficultyFilter.Level
            Dim questions = QuestionBankRepository.SearchQuestions(TextBoxSearch.Text, searchSubjectUid, searchTypeCode, searchDifficulty)
            ListViewQuestions.BeginUpdate()
            Try
                ListViewQuestions.Items.Clear()
                Dim selectedItem As ListViewItem = Nothing
                For Each q In questions
                    ' The first column shows the bank question number, while the database
                    ' QuestionId is kept in Tag below for finding the question later. The
                    ' invariant culture keeps the digits free of culture-specific formatting.
                    Dim item As New ListViewItem(q.BankQuestionNumber.ToString(CultureInfo.InvariantCulture))
                    item.SubItems.Add(GetSubjectName(q.SubjectUid)) : item.SubItems.Add(TranslateQuestionTypeName(q.QuestionTypeCode, q.QuestionTypeName)) : item.SubItems.Add(q.QuestionText)
                    ' An em dash stands in for a blank option summary, both here and in the
                    ' tooltip.
                    item.SubItems.Add(If(String.IsNullOrWhiteSpace(q.OptionSummary), "—", q.OptionSummary))
                    item.SubItems.Add(FormatCorrectAnswerSummary(q))
                    item.SubItems.Add(q.PartCount.ToString(CultureInfo.InvariantCulture))
                    item.SubItems.Add(TranslateDifficultyName(q.DifficultyLevel, q.DifficultyName))
                    ' "0.##" drops trailing zeros and rounds to two decimals: 3 shows as "3", 2.5
                    ' as "2.5" and 1.256 as "1.26".
                    item.SubItems.Add(q.DefaultScore.ToString("0.##", CultureInfo.InvariantCulture))
                    item.SubItems.Add(q.UsageCount.ToString(CultureInfo.InvariantCulture))
                    item.SubItems.Add(FormatListDate(q.LastUsedAt))
                    item.SubItems.Add(FormatQuestionStatus(q.QuestionStatus))
                    item.Tag = q.QuestionId
                    ' VB strings do not interpret escapes, so the two-character sequence \n in the
                    ' localized template is replaced with a real line break before formatting.
                    item.ToolTipText = String.Format(QbText("QuestionTooltip", "Question: {0}\nOptions: {1}\nCorrect answer: {2}\nUsage: {3}").Replace("\n", Environment.NewLine), q.QuestionText, If(String.IsNullOrWhiteSpace(q.OptionSummary), "—", q.OptionSummary), FormatCorrectAnswerSummary(q), q.UsageCount.ToString(CultureInfo.InvariantCulture))
                    ' Applying the item style to every sub-item spreads the type tint across the
                    ' whole row.
                    item.UseItemStyleForSubItems = True
                    item.BackColor = GetQuestionTypeBackColor(q.QuestionTypeCode)
                    item.ForeColor = Color.FromArgb(32, 32, 32)
                    ListViewQuestions.Items.Add(item)
                    ' When several rows match, the later one replaces the earlier, so the last
                    ' matching row is the one selected.
                    If q.QuestionId = selectQuestionId Then selectedItem = item
                Next
                If selectedItem IsNot Nothing Then
                    selectedItem.Selected = True
                    selectedItem.Focused = True
                    selectedItem.EnsureVisible()
                Else
                    ClearListViewSelection(ListViewQuestions)
                End If
            Finally
                ListViewQuestions.EndUpdate()
            End Try
            SetStatus(String.Format(QbText("StatusQuestionCount", "Displayed questions: {0}"), questions.Count))
        Finally
            _loadingQuestionList = False
        End Try
    End Sub

    ' Light background tint per question type so users can scan types quickly in the list.
    Private Shared Function GetQuestionTypeBackColor(typeCode As String) As Color
        ' A null code is treated as empty and the comparison is trimmed but case-sensitive, so
        ' unknown or differently cased codes get the neutral grey.
        Select Case If(typeCode, String.Empty).Trim()
            Case "TrueFalse" : Return Color.FromArgb(225, 244, 255)
            Case "MultipleChoice" : Return Color.FromArgb(242, 229, 255)
            Case "MultipleResponse" : Return Color.FromArgb(255, 239, 214)
            Case "FillBlank" : Return Color.FromArgb(226, 247, 226)
            Case "Matching" : Return Color.FromArgb(255, 248, 204)
            Case Else : Return Color.FromArgb(245, 245, 245)
        End Select
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, treating an unmarked time as local, and reformats it as
    ''' "yyyy-MM-dd HH:mm". Blank input shows an em dash, and text that cannot be parsed is shown
    ''' trimmed but otherwise unchanged.
    ''' </summary>
    Private Shared Function FormatListDate(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "—"
        Dim parsed As DateTime
        If DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, parsed) Then
            Return parsed.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Only the exact codes Draft, Ready and Archived are translated. Any other value is shown
    ''' trimmed as it is, and a blank value shows an em dash.
    ''' </summary>
    Private Shared Function FormatQuestionStatus(value As String) As String
        Select Case If(value, String.Empty).Trim()
            Case "Draft" : Return QbText("Status.Draft", "Draft")
            Case "Ready" : Return QbText("Status.Ready", "Ready")
            Case "Archived" : Return QbText("Status.Archived", "Archived")
            Case Else : Return If(String.IsNullOrWhiteSpace(value), "—", value.Trim())
        End Select
    End Function
#End Region
End Class
