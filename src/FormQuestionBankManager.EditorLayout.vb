' Builds, at runtime, the question list and the single scrolling editor for the question-bank
' form. BuildQuestionList sets up a right-to-left details list with twelve columns and hooks
' SizeChanged, so FitQuestionListColumns keeps the question column stretched. BuildEditor puts an
' auto-sizing one-column table inside a scroll panel. It then calls the question, answers and
' availability builders in that order. Each builder passes its finished panel to AddEditorSection,
' which appends a header row and a content row, so call order becomes top-to-bottom order. Most
' event handlers are attached only after a section's controls have been configured.
Partial Public Class FormQuestionBankManager
    Inherits Form

    ''' <summary>
    ''' Seven-row table for the options-and-answer section. Row 0 is the options header, row 1 the
    ''' options grid, row 2 the parts header, row 3 the parts grid and row 6 the answer-key preview.
    ''' BuildSavedItemsSection receives this table between the parts grid and the preview.
    ''' </summary>
    Private _answersRoot As TableLayoutPanel
    ''' <summary>
    ''' Panel returned by BuildMiniHeader, holding the Options caption and the add/remove option
    ''' buttons; kept in a field so it outlives BuildAnswersTab.
    ''' </summary>
    Private _optionsSectionHeader As Control
    Private _partsSectionHeader As Control

#Region "UI build - list panel"

    ''' <summary>
    ''' The header label is docked Top above ListViewQuestions, which is docked Fill in the host.
    ''' </summary>
    Private Sub BuildQuestionList(host As Control)
        Dim lblHeader As New Label() With {
            .Text = QbText("QuestionListHeader", "Questions - row color indicates type"),
            .Dock = DockStyle.Top,
            .Height = 36,
            .BackColor = Color.FromArgb(64, 64, 64),
            .ForeColor = Color.White,
            .Font = New Font(Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(8, 0, 8, 0)
        }

        With ListViewQuestions
            .Dock = DockStyle.Fill
            .View = View.Details
            ' Deterministic single-click row selection is easier to debug and
            ' does not allow hidden checkbox state to affect future actions.
            .FullRowSelect = True
            .GridLines = True
            .HideSelection = False
            .MultiSelect = False
            .HeaderStyle = ColumnHeaderStyle.Nonclickable
            .BorderStyle = BorderStyle.FixedSingle
            .BackColor = Color.White
            .ForeColor = Color.FromArgb(32, 32, 32)
            .ShowItemToolTips = True
            ' With RightToLeftLayout on, the list mirrors, so column 0 ("#") appears at the right
            ' edge.
            .RightToLeft = RightToLeft.Yes
            .RightToLeftLayout = True
            .UseCompatibleStateImageBehavior = False
        End With

        ' The starting widths of columns 0-2, 4 and 5 match the fixed widths in
        ' FitQuestionListColumns. The 190 for the question column is only used until the first fit
        ' replaces it with the stretch width.
        ListViewQuestions.Columns.Add(QbText("ColumnNumber", "#"), 38, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnSubject", "Subject"), 78, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add(QbText("ColumnType", "Type"), 100, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add(QbText("ColumnQuestion", "Question"), 190, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add(QbText("ColumnOptions", "Options"), 120, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add(QbText("ColumnCorrectAnswer", "Correct Answer"), 100, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnParts", "Parts"), 55, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnDifficulty", "Difficulty"), 80, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add(QbText("ColumnScore", "Score"), 60, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnUsage", "Usage"), 65, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnLastUsed", "Last Used"), 120, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add(QbText("ColumnStatus", "Status"), 70, HorizontalAlignment.Right)

        ' The Fill list is added before the Top header. WinForms docks the last-added control
        ' first, so the header claims its 36-pixel strip and the list fills the rest.
        host.Controls.Add(ListViewQuestions)
        host.Controls.Add(lblHeader)

        AddHandler ListViewQuestions.SizeChanged, AddressOf ListViewQuestions_SizeChanged
        AddHandler ListViewQuestions.SelectedIndexChanged, AddressOf ListViewQuestions_SelectedIndexChanged
        ' Runs once now, but returns early while the list still has zero width. The SizeChanged
        ' handler fits the columns again once the list is laid out.
        FitQuestionListColumns()
    End Sub

    Private Sub ListViewQuestions_SizeChanged(sender As Object, e As EventArgs)
        FitQuestionListColumns()
    End Sub

    ''' <summary>
    ''' Resizes only columns 0-5; columns 6-11 keep the widths given when they were added. For
    ''' example, a client width of 900 gives total 896 and fixed 436, so the question column gets
    ''' 460. A width of 400 gives total 500 (the floor), 500-436=64, raised to the 120 minimum, so
    ''' the other columns then overflow and the list scrolls.
    ''' </summary>
    Private Sub FitQuestionListColumns()
        ' Columns(5) is read below, so the method does nothing if the columns have not all been
        ' added yet.
        If ListViewQuestions.Columns.Count < 6 Then Return
        ' The client width is zero or negative before layout, which would give meaningless widths.
        If ListViewQuestions.ClientSize.Width <= 0 Then Return

        Dim total = Math.Max(500, ListViewQuestions.ClientSize.Width - 4)
        Dim fixedWidths = 38 + 78 + 100 + 120 + 100
        Dim stretch = Math.Max(120, total - fixedWidths)
        ListViewQuestions.Columns(0).Width = 38
        ListViewQuestions.Columns(1).Width = 78
        ListViewQuestions.Columns(2).Width = 100
        ListViewQuestions.Columns(3).Width = stretch
        ListViewQuestions.Columns(4).Width = 120
        ListViewQuestions.Columns(5).Width = 100
    End Sub

#End Region

#Region "UI build - editor panel"

    ''' <summary>
    ''' Sections are stacked in the order of the three builder calls, because AddEditorSection
    ''' always appends at the current RowCount.
    ''' </summary>
    Private Sub BuildEditor(host As Control)
        ' The editor is packaged inside a single scrollable surface so the full
        ' form remains comfortable at 125% Windows scaling and unsaved state stays
        ' together in one place.
        Dim scrollHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }

        ' RowCount starts at 0, so the first section header goes into row 0. AutoSize with Dock
        ' Top lets the table grow taller than the scroll panel, which then scrolls.
        Dim editorRoot As New TableLayoutPanel() With {
            .ColumnCount = 1,
            .RowCount = 0,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .Padding = New Padding(10),
            .BackColor = Color.White
        }
        editorRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        scrollHost.Controls.Add(editorRoot)
        BuildQuestionTab(editorRoot)
        BuildAnswersTab(editorRoot)
        BuildAvailabilityTab(editorRoot)
        host.Controls.Add(scrollHost)
    End Sub

    ''' <summary>
    ''' Appends exactly two rows: a fixed 34-pixel header and an auto-sized content row. For
    ''' example, on an empty table the header goes to row 0 and the content to row 1, and the next
    ''' call uses rows 2 and 3. The content's Dock is forced to Fill, replacing the Top dock its
    ''' builder set.
    ''' </summary>
    Private Shared Sub AddEditorSection(host As TableLayoutPanel, title As String, content As Control)
        Dim headerRow As Integer = host.RowCount
        host.RowCount += 1
        ' RowStyles are added alongside each RowCount increment so that each row index has its own
        ' style.
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        Dim header As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(64, 64, 64),
            .ForeColor = Color.White,
            .Font = New Font(host.Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(8, 0, 8, 0),
            .Margin = New Padding(0)
        }
        host.Controls.Add(header, 0, headerRow)

        Dim contentRow As Integer = host.RowCount
        host.RowCount += 1
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.Dock = DockStyle.Fill
        host.Controls.Add(content, 0, contentRow)
    End Sub

    ''' <summary>
    ''' Lays the fields out as label/value pairs in four columns: two fixed 115-pixel label columns
    ''' and two 50% value columns. Rows 0-3 are 38 pixels high, row 4 (the text caption) is 30 and
    ''' row 5 (the question text) is 175.
    ''' </summary>
    Private Sub BuildQuestionTab(host As TableLayoutPanel)
        Dim tab As New TableLayoutPanel() With {.Dock = DockStyle.Top}
        tab.ColumnCount = 4
        tab.RowCount = 6
        tab.Padding = New Padding(14)
        tab.AutoSize = True
        tab.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tab.Margin = New Padding(0, 0, 0, 8)
        tab.BackColor = Color.White
        tab.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115.0F))
        tab.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        tab.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115.0F))
        tab.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))

        For i As Integer = 0 To 3
            tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        Next
        tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 175.0F))

        ' Question numbers are limited to 1 through 999999.
        NumericBankQuestionNumber.Minimum = 1D
        NumericBankQuestionNumber.Maximum = 999999D
        NumericBankQuestionNumber.Dock = DockStyle.Fill
        NumericBankQuestionNumber.TextAlign = HorizontalAlignment.Center

        ConfigureDropDown(ComboBoxSubject)
        AddHandler ComboBoxSubject.SelectedIndexChanged, AddressOf SubjectSelectionChanged
        AddHandler ComboBoxSubject.SelectionChangeCommitted, AddressOf SubjectSelectionCommitted

        ConfigureDropDown(ComboBoxQuestionType)

        ConfigureDropDown(ComboBoxDifficulty)

        ' The score moves in steps of 0.25 from 0.25 to 1000, shown with two decimals and starting
        ' at 1.
        NumericDefaultScore.Minimum = 0.25D
        NumericDefaultScore.Maximum = 1000D
        NumericDefaultScore.DecimalPlaces = 2
        NumericDefaultScore.Increment = 0.25D
        NumericDefaultScore.Value = 1D
        NumericDefaultScore.Dock = DockStyle.Fill

        ConfigureDropDown(ComboBoxStatus)
        ' Each status item pairs a stored Value ("Draft", "Ready", "Archived") with localized
        ' Display text, so the saved value does not depend on the interface language.
        ComboBoxStatus.Items.AddRange(New Object() {
            New TextValueItem() With {.Value = "Draft", .Display = QbText("Status.Draft", "Draft")},
            New TextValueItem() With {.Value = "Ready", .Display = QbText("Status.Ready", "Ready")},
            New TextValueItem() With {.Value = "Archived", .Display = QbText("Status.Archived", "Archived")}
        })

        CheckBoxQuestionDate.Text = QbText("CheckBoxQuestionDate", "Set question date")
        CheckBoxQuestionDate.Dock = DockStyle.Fill
        DateTimeQuestionDate.Format = DateTimePickerFormat.Short
        DateTimeQuestionDate.Dock = DockStyle.Fill
        ' Starts disabled and is enabled only through the SetDateControlsEnabled handler attached
        ' to the check box below.
        DateTimeQuestionDate.Enabled = False

        tab.Controls.Add(NewLabel(QbText("LabelQuestionNumber", "Question Number")), 0, 0)
        tab.Controls.Add(NumericBankQuestionNumber, 1, 0)
        tab.Controls.Add(NewLabel(QbText("LabelQuestionSubject", "Subject")), 2, 0)
        tab.Controls.Add(ComboBoxSubject, 3, 0)

        tab.Controls.Add(NewLabel(QbText("LabelQuestionType", "Question Type")), 0, 1)
        tab.Controls.Add(ComboBoxQuestionType, 1, 1)
        tab.Controls.Add(NewLabel(QbText("LabelQuestionDifficulty", "Difficulty Level")), 2, 1)
        tab.Controls.Add(ComboBoxDifficulty, 3, 1)

        tab.Controls.Add(NewLabel(QbText("LabelDefaultScore", "Default Score")), 0, 2)
        tab.Controls.Add(NumericDefaultScore, 1, 2)
        tab.Controls.Add(NewLabel(QbText("LabelStatus", "Status")), 2, 2)
        tab.Controls.Add(ComboBoxStatus, 3, 2)

        ' The check box spans columns 0-1 and the date picker spans columns 2-3, so the row does
        ' not follow the label/value pattern.
        tab.Controls.Add(CheckBoxQuestionDate, 0, 3)
        tab.SetColumnSpan(CheckBoxQuestionDate, 2)
        tab.Controls.Add(DateTimeQuestionDate, 2, 3)
        tab.SetColumnSpan(DateTimeQuestionDate, 2)

        Dim questionLabel As New Label() With {
            .Text = QbText("LabelQuestionText", "Question Text"),
            .Dock = DockStyle.Fill,
            .Font = New Font(Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.BottomRight
        }
        tab.Controls.Add(questionLabel, 0, 4)
        tab.SetColumnSpan(questionLabel, 4)

        TextBoxQuestionText.Multiline = True
        TextBoxQuestionText.ScrollBars = ScrollBars.Vertical
        TextBoxQuestionText.Dock = DockStyle.Fill
        TextBoxQuestionText.Font = New Font("Segoe UI", 12.0F)
        tab.Controls.Add(TextBoxQuestionText, 0, 5)
        tab.SetColumnSpan(TextBoxQuestionText, 4)

        ' The section is registered before the handlers are attached. Setting Minimum to 1 on the
        ' question-number box above can raise ValueChanged, and attaching AnswerMapSourceChanged
        ' afterwards keeps that setup change from reaching it.
        AddEditorSection(host, QbText("SectionQuestionData", "Question Details"), tab)
        AddHandler CheckBoxQuestionDate.CheckedChanged, AddressOf SetDateControlsEnabled
        AddHandler ComboBoxQuestionType.SelectedIndexChanged, AddressOf ComboBoxQuestionType_SelectedIndexChanged
        AddHandler NumericBankQuestionNumber.ValueChanged, AddressOf AnswerMapSourceChanged
    End Sub

    ''' <summary>
    ''' Builds the options grid, the parts grid and the answer-key preview into _answersRoot. Row
    ''' heights are 36/145/36/205 for the headers and grids, auto for row 4, 200 for row 5 and 105
    ''' for the preview.
    ''' </summary>
    Private Sub BuildAnswersTab(host As TableLayoutPanel)
        _answersRoot = New TableLayoutPanel() With {.Dock = DockStyle.Top}
        _answersRoot.ColumnCount = 1
        _answersRoot.RowCount = 7
        _answersRoot.Padding = New Padding(10)
        _answersRoot.AutoSize = True
        _answersRoot.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _answersRoot.Margin = New Padding(0, 0, 0, 8)
        _answersRoot.BackColor = Color.White

        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 145.0F))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 205.0F))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 200.0F))
        _answersRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 105.0F))

        ' BuildMiniHeader sets captions on the form's existing add/remove buttons and returns a
        ' panel that contains them.
        _optionsSectionHeader = BuildMiniHeader(QbText("OptionsTitle", "Options"), ButtonAddOption, QbText("ButtonAddOption", "+ Option"), ButtonRemoveOption, QbText("ButtonRemoveOption", "- Option"))
        _answersRoot.Controls.Add(_optionsSectionHeader, 0, 0)

        ' The options grid has three columns: OptionNumber, OptionCode and OptionText, with
        ' OptionText filling the remaining width.
        ConfigureGrid(DataGridViewOptions, True)
        DataGridViewOptions.Dock = DockStyle.Fill
        DataGridViewOptions.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "OptionNumber", .HeaderText = QbText("ColumnOptionNumber", "Option Number"), .Width = 90})
        DataGridViewOptions.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "OptionCode", .HeaderText = QbText("ColumnOptionCode", "Code"), .Width = 75})
        DataGridViewOptions.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "OptionText", .HeaderText = QbText("ColumnOptionText", "Option Text"), .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        _answersRoot.Controls.Add(DataGridViewOptions, 0, 1)

        _partsSectionHeader = BuildMiniHeader(QbText("PartsTitle", "Parts and Correct Answer"), ButtonAddPart, QbText("ButtonAddPart", "+ Part"), ButtonRemovePart, QbText("ButtonRemovePart", "- Part"))
        _answersRoot.Controls.Add(_partsSectionHeader, 0, 2)

        ConfigureGrid(DataGridViewParts, True)
        DataGridViewParts.Dock = DockStyle.Fill
        DataGridViewParts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "PartNumber", .HeaderText = QbText("ColumnPartNumber", "Part Number"), .Width = 82})
        DataGridViewParts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "PartText", .HeaderText = QbText("ColumnPartText", "Part Text"), .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 220})
        ' The choice column gets no items here, so its drop-down stays empty until items are
        ' supplied elsewhere. DisplayStyleForCurrentCellOnly is False, so every row shows the
        ' drop-down button, not just the current cell.
        DataGridViewParts.Columns.Add(New DataGridViewComboBoxColumn() With {
            .Name = "CorrectAnswerChoice",
            .HeaderText = QbText("ColumnCorrectAnswerChoice", "Correct Answer - choose"),
            .Width = 175,
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
            .FlatStyle = FlatStyle.Flat,
            .DisplayStyleForCurrentCellOnly = False
        })
        DataGridViewParts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "CorrectAnswerText", .HeaderText = QbText("ColumnCorrectAnswerText", "Correct Answer Text"), .Width = 220})
        DataGridViewParts.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "PartScore", .HeaderText = QbText("ColumnPartScore", "Score"), .Width = 72})
        _answersRoot.Controls.Add(DataGridViewParts, 0, 3)

        ' Called after rows 0-3 are filled and before the preview is placed in row 6.
        BuildSavedItemsSection(_answersRoot)

        Dim answerMapPanel As New Panel() With {.Dock = DockStyle.Fill}
        Dim answerMapHeader As New Label() With {
            .Text = QbText("AnswerMapPreviewLabel", "Answer key preview - e.g. 1D, with compatible correction tags below:"),
            .Dock = DockStyle.Top,
            .Height = 34,
            .Font = New Font(Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight
        }

        ' The preview is read-only, left-to-right and monospaced inside the right-to-left form, so
        ' the answer-key text keeps its order and column alignment.
        TextBoxAnswerMapTagPreview.Dock = DockStyle.Fill
        TextBoxAnswerMapTagPreview.Multiline = True
        TextBoxAnswerMapTagPreview.ReadOnly = True
        TextBoxAnswerMapTagPreview.ScrollBars = ScrollBars.Vertical
        TextBoxAnswerMapTagPreview.Font = New Font("Consolas", 9.5F)
        TextBoxAnswerMapTagPreview.BackColor = Color.FromArgb(248, 248, 248)
        TextBoxAnswerMapTagPreview.RightToLeft = RightToLeft.No
        ' Fill before Top, as in the list panel, so the caption label is docked first and the
        ' preview text box fills the space below it.
        answerMapPanel.Controls.Add(TextBoxAnswerMapTagPreview)
        answerMapPanel.Controls.Add(answerMapHeader)
        _answersRoot.Controls.Add(answerMapPanel, 0, 6)

        ' The whole answers table becomes one content row under the "Options and Answer" header.
        AddEditorSection(host, QbText("OptionsAndAnswerSection", "Options and Answer"), _answersRoot)

        AddHandler ButtonAddOption.Click, AddressOf ButtonAddOption_Click
        AddHandler ButtonRemoveOption.Click, AddressOf ButtonRemoveOption_Click
        AddHandler ButtonAddPart.Click, AddressOf ButtonAddPart_Click
        AddHandler ButtonRemovePart.Click, AddressOf ButtonRemovePart_Click
        ' Cell formatting on the options grid goes through FormatTrueFalseOptionCode.
        AddHandler DataGridViewOptions.CellFormatting, AddressOf FormatTrueFalseOptionCode
        ' Both grids share AnswersGridChanged for value edits and AnswersRowsChanged for row
        ' removals, so changes in either grid follow the same path.
        AddHandler DataGridViewOptions.CellValueChanged, AddressOf AnswersGridChanged
        AddHandler DataGridViewParts.CellValueChanged, AddressOf AnswersGridChanged
        AddHandler DataGridViewOptions.RowsRemoved, AddressOf AnswersRowsChanged
        AddHandler DataGridViewParts.RowsRemoved, AddressOf AnswersRowsChanged
    End Sub

    ''' <summary>
    ''' Reuses the buttons passed in instead of creating new ones, so their Click handlers can be
    ''' attached elsewhere. Both buttons get a width of 88 and are docked Left, and the label docked
    ''' Fill takes the width that remains.
    ''' </summary>
    Private Function BuildMiniHeader(title As String, firstButton As Button, firstCaption As String, secondButton As Button, secondCaption As String) As Control
        Dim header As New Panel() With {.Dock = DockStyle.Fill}
        Dim label As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .Font = New Font(Font, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight
        }
        firstButton.Text = firstCaption
        firstButton.Width = 88
        firstButton.Dock = DockStyle.Left
        secondButton.Text = secondCaption
        secondButton.Width = 88
        secondButton.Dock = DockStyle.Left
        header.Controls.Add(label)
        header.Controls.Add(firstButton)
        header.Controls.Add(secondButton)
        ' Moving the label to the front of the z-order makes it dock last, so it fills only the
        ' space left after the buttons. Because the last-added control docks first, secondButton
        ' ends up at the far left with firstButton to its right.
        label.BringToFront()
        Return header
    End Function

#End Region

End Class
