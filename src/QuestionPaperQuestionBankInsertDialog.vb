' A modal picker that lists question-bank questions filtered by type and search text, previews the
' selected question, and hands it back through SelectedQuestion. The constructor builds the layout
' and wires the handlers, then loads the types; the first refresh runs once the _loading flag is
' cleared. Any change of type or search text rebuilds the list and drops the current selection.
' Choosing a row loads that question's full data and enables Insert. Insert, Enter or a
' double-click closes the form with OK, but only while a loaded question is held.
Imports System.Globalization

''' <summary>
''' Combo-box entry for one question type: ToString supplies the visible DisplayName, and Code is
''' the value passed to the search.
''' </summary>
Public NotInheritable Class QuestionPaperQuestionBankTypeItem
    Public Property Code As String = String.Empty
    Public Property DisplayName As String = String.Empty

    Public Overrides Function ToString() As String
        Return Me.DisplayName
    End Function
End Class

Partial Public NotInheritable Class QuestionPaperQuestionBankInsertDialog

    ''' <summary>
    ''' True while the type combo is being filled, because setting SelectedIndex raises
    ''' SelectedIndexChanged; the handlers and RefreshQuestionList return early while it is set.
    ''' </summary>
    Private _loading As Boolean
    ''' <summary>
    ''' Full data of the current row; it is reset to Nothing on every refresh and on every failed
    ''' load, so a non-Nothing value is what allows Insert.
    ''' </summary>
    Private _selectedQuestion As QuestionBankRepository.QuestionEditData

    Public ReadOnly Property SelectedQuestion As QuestionBankRepository.QuestionEditData
        Get
            Return _selectedQuestion
        End Get
    End Property

    ''' <summary>
    ''' Controls and handlers have to exist before LoadQuestionTypes, which fills the combo and runs
    ''' the first list refresh.
    ''' </summary>
    Public Sub New()
        InitializeDialog()
        LoadQuestionTypes()
    End Sub

    Private Sub InitializeDialog()
        Me.Text = "Insert Question from Question Bank"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.RightToLeft = RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        Me.BackColor = Color.FromArgb(242, 242, 242)
        Me.MinimumSize = New Size(900, 560)
        Me.Size = New Size(1080, 680)

        Dim topPanel As New TableLayoutPanel()
        topPanel.Dock = DockStyle.Top
        topPanel.Height = 72
        topPanel.ColumnCount = 4
        topPanel.RowCount = 2
        topPanel.Padding = New Padding(8)
        topPanel.BackColor = Color.White
        With topPanel
            ' The two label columns have fixed widths, and the remaining width is split 38/62
            ' between the type combo and the search box.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))

            .Controls.Add(NewLabel("Question Type"), 0, 0)
            ComboBoxQuestionType.Dock = DockStyle.Fill
            ComboBoxQuestionType.DropDownStyle = ComboBoxStyle.DropDownList
            ComboBoxQuestionType.FormattingEnabled = True
            .Controls.Add(ComboBoxQuestionType, 1, 0)

            .Controls.Add(NewLabel("Search"), 2, 0)
            TextBoxSearch.Dock = DockStyle.Fill
            SetCueBanner(TextBoxSearch, "Question number or text")
            .Controls.Add(TextBoxSearch, 3, 0)

            Dim hintLabel As New Label()
            hintLabel.Dock = DockStyle.Fill
            hintLabel.Text = "Select a question and click Insert. The correct answer is stored in the block data and is hidden from students."
            hintLabel.TextAlign = ContentAlignment.MiddleRight
            hintLabel.ForeColor = Color.FromArgb(80, 80, 80)
            hintLabel.AutoEllipsis = True
            .Controls.Add(hintLabel, 0, 1)
            .SetColumnSpan(hintLabel, 4)
        End With
        Me.Controls.Add(topPanel)

        Dim splitContainer As New SplitContainer()
        splitContainer.Dock = DockStyle.Fill
        splitContainer.Orientation = Orientation.Vertical
        splitContainer.SplitterDistance = 590
        splitContainer.SplitterWidth = 6
        splitContainer.BackColor = Color.FromArgb(128, 128, 128)

        ConfigureQuestionList()
        splitContainer.Panel1.Controls.Add(ListViewQuestions)

        Dim previewPanel As New Panel()
        previewPanel.Dock = DockStyle.Fill
        previewPanel.Padding = New Padding(8)
        previewPanel.BackColor = Color.White
        With previewPanel
            Dim previewTitle As New Label()
            previewTitle.Dock = DockStyle.Top
            previewTitle.Height = 28
            previewTitle.Text = "Question and Answer Preview"
            previewTitle.Font = New Font(Me.Font, FontStyle.Bold)
            previewTitle.TextAlign = ContentAlignment.MiddleRight
            .Controls.Add(previewTitle)

            TextBoxPreview.Dock = DockStyle.Fill
            TextBoxPreview.Multiline = True
            TextBoxPreview.ReadOnly = True
            TextBoxPreview.ScrollBars = ScrollBars.Both
            TextBoxPreview.WordWrap = False
            TextBoxPreview.BackColor = Color.FromArgb(250, 250, 250)
            .Controls.Add(TextBoxPreview)
            ' Fill-docked controls are brought to the front of the z-order so they are laid out
            ' after their Top- and Bottom-docked siblings and take only the space those leave.
            TextBoxPreview.BringToFront()
        End With
        splitContainer.Panel2.Controls.Add(previewPanel)
        Me.Controls.Add(splitContainer)
        splitContainer.BringToFront()

        Dim buttonsPanel As New Panel()
        buttonsPanel.Dock = DockStyle.Bottom
        buttonsPanel.Height = 48
        buttonsPanel.Padding = New Padding(8)
        buttonsPanel.BackColor = Color.FromArgb(242, 242, 242)
        With buttonsPanel
            LabelStatus.Dock = DockStyle.Fill
            LabelStatus.TextAlign = ContentAlignment.MiddleRight
            LabelStatus.ForeColor = Color.FromArgb(90, 90, 90)
            ' Added before the buttons, so it stays frontmost and, being Fill-docked, gets the
            ' width left over once both Left-docked buttons are placed.
            .Controls.Add(LabelStatus)

            ButtonCancel.Text = "Cancel"
            ButtonCancel.DialogResult = DialogResult.Cancel
            ButtonCancel.Dock = DockStyle.Left
            ButtonCancel.Width = 90
            .Controls.Add(ButtonCancel)

            ButtonInsert.Text = "Insert Question"
            ButtonInsert.Enabled = False
            ButtonInsert.Dock = DockStyle.Left
            ButtonInsert.Width = 110
            ButtonInsert.Margin = New Padding(0, 0, 6, 0)
            .Controls.Add(ButtonInsert)
        End With
        Me.Controls.Add(buttonsPanel)

        ' Enter clicks Insert, which closes only through AcceptSelectedQuestion because it has no
        ' DialogResult; Esc or Cancel closes with Cancel.
        Me.AcceptButton = ButtonInsert
        Me.CancelButton = ButtonCancel

        AddHandler ComboBoxQuestionType.SelectedIndexChanged, AddressOf QuestionTypeChanged
        AddHandler TextBoxSearch.TextChanged, AddressOf SearchTextChanged
        AddHandler ListViewQuestions.SelectedIndexChanged, AddressOf QuestionSelectionChanged
        AddHandler ListViewQuestions.DoubleClick, AddressOf ListViewQuestions_DoubleClick
        AddHandler ButtonInsert.Click, AddressOf ButtonInsert_Click
    End Sub

    ''' <summary>
    ''' Right-aligned caption that fills its table cell, with a 5-pixel right margin.
    ''' </summary>
    Private Shared Function NewLabel(caption As String) As Label
        Return New Label With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Margin = New Padding(0, 0, 5, 0)
        }
    End Function

    Private Sub ConfigureQuestionList()
        With ListViewQuestions
            .Name = "ListViewQuestionBankQuestions"
            .Dock = DockStyle.Fill
            .View = View.Details
            .FullRowSelect = True
            .GridLines = True
            .HideSelection = False
            .MultiSelect = False
            .UseCompatibleStateImageBehavior = False
            .RightToLeft = RightToLeft.Yes
            .RightToLeftLayout = True
        End With

        ' Column order must match the sub-item order added in RefreshQuestionList: number, text,
        ' answers, correct answer.
        ListViewQuestions.Columns.Add("No.", 70, HorizontalAlignment.Center)
        ListViewQuestions.Columns.Add("Question Text", 270, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add("Answers", 220, HorizontalAlignment.Right)
        ListViewQuestions.Columns.Add("Correct", 180, HorizontalAlignment.Right)
    End Sub

    Private Sub LoadQuestionTypes()
        _loading = True
        Try
            ComboBoxQuestionType.Items.Clear()
            ' Each type supplies a Value, stored as Code for searching, and a Display shown in the
            ' combo.
            For Each questionType In QuestionBankRepository.GetQuestionTypes()
                ComboBoxQuestionType.Items.Add(New QuestionPaperQuestionBankTypeItem() With {
                    .Code = questionType.Value,
                    .DisplayName = questionType.Display
                })
            Next

            ' With no types, nothing is selected and the refresh below reports that a type must be
            ' chosen.
            If ComboBoxQuestionType.Items.Count > 0 Then
                ComboBoxQuestionType.SelectedIndex = 0
            End If
        Catch ex As Exception
            LabelStatus.Text = "Unable to load question types: " & ex.Message
            ButtonInsert.Enabled = False
        Finally
            _loading = False
        End Try

        ' Outside the Try so it runs after both success and failure, once _loading is already
        ' False.
        RefreshQuestionList()
    End Sub

    Private Sub QuestionTypeChanged(sender As Object, e As EventArgs)
        If _loading Then
            Exit Sub
        End If

        RefreshQuestionList()
    End Sub

    Private Sub SearchTextChanged(sender As Object, e As EventArgs)
        If _loading Then
            Exit Sub
        End If

        RefreshQuestionList()
    End Sub

    Private Sub RefreshQuestionList()
        If _loading Then
            Exit Sub
        End If

        ' Clearing selection state first means a failed or empty search never leaves a stale
        ' question ready to insert.
        _selectedQuestion = Nothing
        TextBoxPreview.Clear()
        ButtonInsert.Enabled = False

        ListViewQuestions.BeginUpdate()
        Try
            ListViewQuestions.Items.Clear()
            Dim selectedType = TryCast(ComboBoxQuestionType.SelectedItem, QuestionPaperQuestionBankTypeItem)
            If selectedType Is Nothing Then
                LabelStatus.Text = "Select a question type first."
                ' Exit Try still runs Finally, so EndUpdate always pairs with BeginUpdate.
                Exit Try
            End If

            Dim questions = QuestionBankRepository.SearchQuestions(TextBoxSearch.Text.Trim(), String.Empty, selectedType.Code, Nothing)
            For Each questionItem In questions
                Dim listViewItem As New ListViewItem(questionItem.BankQuestionNumber.ToString(CultureInfo.InvariantCulture))
                listViewItem.SubItems.Add(questionItem.QuestionText)
                listViewItem.SubItems.Add(questionItem.OptionSummary)
                listViewItem.SubItems.Add(questionItem.CorrectAnswerSummary)
                ' The list item is kept in Tag so the selection handler can read its QuestionId
                ' and type name.
                listViewItem.Tag = questionItem
                listViewItem.BackColor = GetQuestionTypeColor(questionItem.QuestionTypeCode)
                ListViewQuestions.Items.Add(listViewItem)
            Next

            LabelStatus.Text = "Question count: " & questions.Count.ToString(CultureInfo.InvariantCulture)
            If ListViewQuestions.Items.Count > 0 Then
                ' Selecting the first row raises SelectedIndexChanged, which loads and previews
                ' that question and enables Insert.
                ListViewQuestions.Items(0).Selected = True
            End If
        Catch ex As Exception
            LabelStatus.Text = "Unable to read Question Bank: " & ex.Message
        Finally
            ListViewQuestions.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Row tint by type code; Nothing becomes an empty string and spaces are trimmed, so " Essay "
    ''' gives the pale green (225, 245, 238), while any unlisted code gives white.
    ''' </summary>
    Private Shared Function GetQuestionTypeColor(typeCode As String) As Color
        Select Case (If(typeCode, String.Empty)).Trim()
            Case "TrueFalse"
                Return Color.FromArgb(232, 245, 233)
            Case "MultipleChoice", "MultipleResponse"
                Return Color.FromArgb(232, 240, 254)
            Case "FillBlank", "WordBank"
                Return Color.FromArgb(255, 243, 224)
            Case "Matching"
                Return Color.FromArgb(243, 229, 245)
            Case "Essay"
                Return Color.FromArgb(225, 245, 238)
            Case Else
                Return Color.White
        End Select
    End Function

    Private Sub QuestionSelectionChanged(sender As Object, e As EventArgs)
        ' An empty selection, which also happens while the list is being cleared, disables Insert.
        If ListViewQuestions.SelectedItems.Count = 0 Then
            _selectedQuestion = Nothing
            TextBoxPreview.Clear()
            ButtonInsert.Enabled = False
            Exit Sub
        End If

        Dim selectedItem = TryCast(ListViewQuestions.SelectedItems(0).Tag, QuestionBankRepository.QuestionListItem)
        ' If the Tag holds no list item, the previous question and preview are left as they were.
        If selectedItem Is Nothing Then
            Exit Sub
        End If

        Try
            _selectedQuestion = QuestionBankRepository.LoadQuestion(selectedItem.QuestionId)
            ' A Nothing result keeps _selectedQuestion empty, so AcceptSelectedQuestion will
            ' refuse it.
            If _selectedQuestion Is Nothing Then
                ButtonInsert.Enabled = False
                TextBoxPreview.Text = "Unable to load the selected question."
                Exit Sub
            End If

            TextBoxPreview.Text = QuestionPaperQuestionBankHtmlRenderer.BuildPreviewText(_selectedQuestion, selectedItem.QuestionTypeName)
            ButtonInsert.Enabled = True
        Catch ex As Exception
            _selectedQuestion = Nothing
            ButtonInsert.Enabled = False
            TextBoxPreview.Text = "Unable to load question data:" & Environment.NewLine & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Goes through the same check as the button, so a double-click with no loaded question shows
    ''' the prompt instead of closing.
    ''' </summary>
    Private Sub ListViewQuestions_DoubleClick(sender As Object, e As EventArgs)
        AcceptSelectedQuestion()
    End Sub

    Private Sub ButtonInsert_Click(sender As Object, e As EventArgs)
        AcceptSelectedQuestion()
    End Sub

    Private Sub AcceptSelectedQuestion()
        ' _selectedQuestion is the only gate, and it is set only after a question has loaded
        ' successfully.
        If _selectedQuestion Is Nothing Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M117", "Select a question from the list first."), OMRMessageBoxText.T("M118", "Insert Question"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The OK result lets the caller of ShowDialog read SelectedQuestion after the form closes.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
