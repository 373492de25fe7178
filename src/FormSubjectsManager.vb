' Builds a subjects maintenance window in code and routes add, update and deactivate requests
' through SubjectRepository. The constructor discards the controls InitializeComponent created,
' then builds a four-row layout of a details group, a read-only grid, a status label and a button
' bar, and wires events only after every control exists. Loading fills the grid and stores each
' SubjectRecord in its row's Tag. Selecting a row copies that record into _selectedSubject and the
' text boxes and switches the form to edit mode; ClearSubjectFields switches it back to add mode.
' Each successful write reloads the grid and clears the fields, and repository exceptions are
' split into warnings and error messages.
Partial Public Class FormSubjectsManager

    ''' <summary>
    ''' Holds the record behind the last selected grid row, and Nothing means add mode. Update and
    ''' Deactivate take the SubjectID from here rather than from the grid. Every caller of
    ''' LoadSubjects follows it with ClearSubjectFields, so a stale record does not survive a
    ''' reload.
    ''' </summary>
    Private _selectedSubject As SubjectRecord

    Public Sub New()

        InitializeComponent()
        ' Must run after InitializeComponent, because it removes and replaces the controls that
        ' call created.
        BuildInterface()

    End Sub

    Private Sub BuildInterface()

        ' Suspending layout stops each property and child change below from triggering its own
        ' layout pass; ResumeLayout(True) performs one pass at the end.
        SuspendLayout()

        ' Order matters: the main table must exist before the sections are added into its cells,
        ' and RegisterEvents runs last because it attaches handlers to controls the earlier steps
        ' create; run earlier, it would meet Nothing references.
        RemoveDesignerControls()
        ConfigureForm()
        CreateMainLayout()
        CreateSubjectDetailsSection()
        CreateSubjectsGrid()
        CreateStatusLabel()
        CreateCommandButtons()
        RegisterEvents()

        ResumeLayout(True)

    End Sub

    Private Sub RemoveDesignerControls()

        ' Always takes index 0, because each Remove shifts the remaining controls down; a For Each
        ' over Controls would fail once the collection changes. Each removed control is disposed
        ' so its handle and resources are released.
        While Controls.Count > 0

            Dim OldControl As Control = Controls(0)
            Controls.Remove(OldControl)
            OldControl.Dispose()

        End While

    End Sub

    Private Sub ConfigureForm()

        Name = "FormSubjectsManager"
        Text = "Subjects Manager"
        StartPosition = FormStartPosition.CenterParent

        FormBorderStyle = FormBorderStyle.Sizable
        ' The minimum size keeps the four-column details row usable. Below the width the buttons
        ' need, the flow panel wraps them onto another line.
        MinimumSize = New Size(760, 520)
        Size = New Size(950, 650)

        MinimizeBox = False
        MaximizeBox = True
        ShowIcon = False
        ' KeyPreview lets FormSubjectsManager_KeyDown see Escape and Ctrl+N even while a text box
        ' or the grid has focus.
        KeyPreview = True
        ' Dpi scaling resizes the fixed pixel sizes used throughout in proportion to the screen's
        ' DPI.
        AutoScaleMode = AutoScaleMode.Dpi
        ' Right-to-left is switched off explicitly so the left-aligned labels and the
        ' left-to-right button flow appear as laid out.
        RightToLeft = RightToLeft.No
        RightToLeftLayout = False
        BackColor = Color.WhiteSmoke
        Font = New Font("Segoe UI", 10.0!, FontStyle.Regular, GraphicsUnit.Point)

    End Sub

    Private Sub CreateMainLayout()

        ' Rows are 0 for the details group (auto height), 1 for the grid, 2 for the status label
        ' and 3 for the button bar. Row 1 is the only percent row, so on resize only the grid
        ' grows or shrinks.
        TableLayoutPanelSubjectsMain = New TableLayoutPanel()
        TableLayoutPanelSubjectsMain.Name = "TableLayoutPanelSubjectsMain"
        TableLayoutPanelSubjectsMain.Dock = DockStyle.Fill
        TableLayoutPanelSubjectsMain.ColumnCount = 1
        TableLayoutPanelSubjectsMain.RowCount = 4
        TableLayoutPanelSubjectsMain.Padding = New Padding(12)
        TableLayoutPanelSubjectsMain.BackColor = Color.WhiteSmoke
        TableLayoutPanelSubjectsMain.CellBorderStyle = TableLayoutPanelCellBorderStyle.None

        TableLayoutPanelSubjectsMain.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 100.0!))
        TableLayoutPanelSubjectsMain.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))
        TableLayoutPanelSubjectsMain.RowStyles.Add(
            New RowStyle(SizeType.Percent, 100.0!))
        TableLayoutPanelSubjectsMain.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))
        TableLayoutPanelSubjectsMain.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))

        Controls.Add(TableLayoutPanelSubjectsMain)

    End Sub

    Private Sub CreateSubjectDetailsSection()

        ' AutoSize with GrowAndShrink makes the group fit the height of its inner table, which in
        ' turn fits its auto-sized rows, so this section never takes more height than its fields
        ' need.
        GroupBoxSubjectDetails = New GroupBox() With {
            .Name = "GroupBoxSubjectDetails",
            .Text = "Subject Details",
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12, 18, 12, 12),
            .Margin = New Padding(0, 0, 0, 10),
            .BackColor = Color.White,
            .ForeColor = Color.Black,
            .TabStop = False
        }

        TableLayoutPanelSubjectDetails = New TableLayoutPanel()
        TableLayoutPanelSubjectDetails.Name = "TableLayoutPanelSubjectDetails"
        TableLayoutPanelSubjectDetails.Dock = DockStyle.Top
        TableLayoutPanelSubjectDetails.AutoSize = True
        TableLayoutPanelSubjectDetails.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TableLayoutPanelSubjectDetails.ColumnCount = 4
        TableLayoutPanelSubjectDetails.RowCount = 2
        TableLayoutPanelSubjectDetails.Padding = New Padding(4)
        TableLayoutPanelSubjectDetails.Margin = New Padding(0)
        TableLayoutPanelSubjectDetails.BackColor = Color.White
        TableLayoutPanelSubjectDetails.CellBorderStyle = TableLayoutPanelCellBorderStyle.None

        ' The four percentages add to 100 and alternate label, field, label, field. Example: on an
        ' 800 px inner width the name box gets about 296 px and the code box about 240 px, before
        ' margins.
        TableLayoutPanelSubjectDetails.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 18.0!))
        TableLayoutPanelSubjectDetails.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 37.0!))
        TableLayoutPanelSubjectDetails.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 15.0!))
        TableLayoutPanelSubjectDetails.ColumnStyles.Add(
            New ColumnStyle(SizeType.Percent, 30.0!))
        TableLayoutPanelSubjectDetails.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))
        TableLayoutPanelSubjectDetails.RowStyles.Add(
            New RowStyle(SizeType.AutoSize))

        LabelSubjectName = CreateFieldLabel(
            "LabelSubjectName",
            "Subject Name")

        ' The second argument becomes MaxLength, so typing stops at 150, 50 and 500 characters for
        ' name, code and description.
        TextBoxSubjectName = CreateTextBox(
            "TextBoxSubjectName",
            150)

        LabelSubjectCode = CreateFieldLabel(
            "LabelSubjectCode",
            "Subject Code")

        TextBoxSubjectCode = CreateTextBox(
            "TextBoxSubjectCode",
            50)

        LabelSubjectDescription = CreateFieldLabel(
            "LabelSubjectDescription",
            "Description")

        TextBoxSubjectDescription = CreateTextBox(
            "TextBoxSubjectDescription",
            500)

        TableLayoutPanelSubjectDetails.Controls.Add(
            LabelSubjectName,
            0,
            0)
        TableLayoutPanelSubjectDetails.Controls.Add(
            TextBoxSubjectName,
            1,
            0)
        TableLayoutPanelSubjectDetails.Controls.Add(
            LabelSubjectCode,
            2,
            0)
        TableLayoutPanelSubjectDetails.Controls.Add(
            TextBoxSubjectCode,
            3,
            0)

        TableLayoutPanelSubjectDetails.Controls.Add(
            LabelSubjectDescription,
            0,
            1)
        TableLayoutPanelSubjectDetails.Controls.Add(
            TextBoxSubjectDescription,
            1,
            1)
        ' Spanning columns 1 to 3 gives the description 37 + 15 + 30 = 82 percent of the width,
        ' about 656 px in the 800 px example.
        TableLayoutPanelSubjectDetails.SetColumnSpan(
            TextBoxSubjectDescription,
            3)

        GroupBoxSubjectDetails.Controls.Add(TableLayoutPanelSubjectDetails)
        TableLayoutPanelSubjectsMain.Controls.Add(GroupBoxSubjectDetails, 0, 0)

    End Sub

    Private Sub CreateSubjectsGrid()

        ' The grid is display-only: editing, adding and deleting rows are disabled and MultiSelect
        ' is off, so at most one full row is selected and the text boxes are the only way to edit.
        ' AutoGenerateColumns is off because the columns below are defined by hand.
        DataGridViewSubjects = New DataGridView() With {
            .Name = "DataGridViewSubjects",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .ReadOnly = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AllowUserToResizeRows = False,
            .AutoGenerateColumns = False,
            .RowHeadersVisible = False,
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None,
            .ColumnHeadersHeightSizeMode =
                DataGridViewColumnHeadersHeightSizeMode.AutoSize
        }

        DataGridViewSubjects.DefaultCellStyle.SelectionBackColor =
            Color.LightSteelBlue
        DataGridViewSubjects.DefaultCellStyle.SelectionForeColor =
            Color.Black
        DataGridViewSubjects.AlternatingRowsDefaultCellStyle.BackColor =
            Color.WhiteSmoke

        ' The ID column is hidden but comes first, so each row still carries the identifier. The
        ' order of the four columns must match the order in which LoadSubjects passes values to
        ' Rows.Add.
        Dim ColumnSubjectID As New DataGridViewTextBoxColumn()
        ColumnSubjectID.Name = "ColumnSubjectID"
        ColumnSubjectID.HeaderText = "ID"
        ColumnSubjectID.Visible = False

        Dim ColumnSubjectName As New DataGridViewTextBoxColumn()
        ColumnSubjectName.Name = "ColumnSubjectName"
        ColumnSubjectName.HeaderText = "Subject Name"
        ColumnSubjectName.AutoSizeMode =
            DataGridViewAutoSizeColumnMode.Fill
        ' The fill weights 38, 22 and 40 add to 100 and share the visible width. For 900 px
        ' available, the columns get about 342, 198 and 360 px. The hidden ID column takes no
        ' share.
        ColumnSubjectName.FillWeight = 38.0!

        Dim ColumnSubjectCode As New DataGridViewTextBoxColumn()
        ColumnSubjectCode.Name = "ColumnSubjectCode"
        ColumnSubjectCode.HeaderText = "Subject Code"
        ColumnSubjectCode.AutoSizeMode =
            DataGridViewAutoSizeColumnMode.Fill
        ColumnSubjectCode.FillWeight = 22.0!

        Dim ColumnSubjectDescription As New DataGridViewTextBoxColumn()
        ColumnSubjectDescription.Name = "ColumnSubjectDescription"
        ColumnSubjectDescription.HeaderText = "Description"
        ColumnSubjectDescription.AutoSizeMode =
            DataGridViewAutoSizeColumnMode.Fill
        ColumnSubjectDescription.FillWeight = 40.0!

        DataGridViewSubjects.Columns.AddRange(New DataGridViewColumn() {
            ColumnSubjectID,
            ColumnSubjectName,
            ColumnSubjectCode,
            ColumnSubjectDescription
        })

        ' Row 1 is the percent row, so the grid takes all the height the other rows leave.
        TableLayoutPanelSubjectsMain.Controls.Add(DataGridViewSubjects, 0, 1)

    End Sub

    Private Sub CreateStatusLabel()

        ' The initial text uses the same format that LoadSubjects writes, so the label reads
        ' correctly before the first load.
        LabelSubjectsStatus = New Label() With {
            .Name = "LabelSubjectsStatus",
            .Text = "Active subjects: 0",
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(3, 2, 3, 8),
            .ForeColor = Color.DimGray
        }

        TableLayoutPanelSubjectsMain.Controls.Add(LabelSubjectsStatus, 0, 2)

    End Sub

    Private Sub CreateCommandButtons()

        FlowLayoutPanelSubjectButtons = New FlowLayoutPanel()
        FlowLayoutPanelSubjectButtons.Name =
            "FlowLayoutPanelSubjectButtons"
        FlowLayoutPanelSubjectButtons.Dock = DockStyle.Fill
        FlowLayoutPanelSubjectButtons.AutoSize = True
        FlowLayoutPanelSubjectButtons.AutoSizeMode = AutoSizeMode.GrowAndShrink
        FlowLayoutPanelSubjectButtons.FlowDirection =
            FlowDirection.LeftToRight
        FlowLayoutPanelSubjectButtons.WrapContents = True
        FlowLayoutPanelSubjectButtons.Padding = New Padding(0)
        FlowLayoutPanelSubjectButtons.Margin = New Padding(0)

        ButtonAddSubject = CreateCommandButton(
            "ButtonAddSubject",
            "Add")
        ButtonUpdateSubject = CreateCommandButton(
            "ButtonUpdateSubject",
            "Update")
        ButtonDeactivateSubject = CreateCommandButton(
            "ButtonDeactivateSubject",
            "Deactivate")
        ButtonClearSubject = CreateCommandButton(
            "ButtonClearSubject",
            "Clear")
        ButtonClose = CreateCommandButton(
            "ButtonClose",
            "Close")

        ' Update and Deactivate start disabled because nothing is selected yet.
        ' DataGridViewSubjects_SelectionChanged and ClearSubjectFields toggle all three edit
        ' buttons together.
        ButtonUpdateSubject.Enabled = False
        ButtonDeactivateSubject.Enabled = False

        ButtonAddSubject.BackColor = Color.Honeydew
        ButtonUpdateSubject.BackColor = Color.LightCyan
        ButtonDeactivateSubject.BackColor = Color.MistyRose

        ' With DialogResult set to Cancel, clicking Close on a modally shown form ends the dialog
        ' with that result, and CancelButton maps Escape to this button.
        ButtonClose.DialogResult = DialogResult.Cancel

        CancelButton = ButtonClose

        ' The order in which the buttons are added sets their left-to-right order in the flow
        ' panel.
        FlowLayoutPanelSubjectButtons.Controls.Add(ButtonAddSubject)
        FlowLayoutPanelSubjectButtons.Controls.Add(ButtonUpdateSubject)
        FlowLayoutPanelSubjectButtons.Controls.Add(ButtonDeactivateSubject)
        FlowLayoutPanelSubjectButtons.Controls.Add(ButtonClearSubject)
        FlowLayoutPanelSubjectButtons.Controls.Add(ButtonClose)

        TableLayoutPanelSubjectsMain.Controls.Add(
            FlowLayoutPanelSubjectButtons,
            0,
            3)

    End Sub

    ''' <summary>
    ''' Each handler is attached once, from the constructor path. Calling RegisterEvents a second
    ''' time would attach duplicates and run every handler twice.
    ''' </summary>
    Private Sub RegisterEvents()

        AddHandler Load, AddressOf FormSubjectsManager_Load
        AddHandler KeyDown, AddressOf FormSubjectsManager_KeyDown

        AddHandler DataGridViewSubjects.SelectionChanged,
            AddressOf DataGridViewSubjects_SelectionChanged

        AddHandler ButtonAddSubject.Click,
            AddressOf ButtonAddSubject_Click
        AddHandler ButtonUpdateSubject.Click,
            AddressOf ButtonUpdateSubject_Click
        AddHandler ButtonDeactivateSubject.Click,
            AddressOf ButtonDeactivateSubject_Click
        AddHandler ButtonClearSubject.Click,
            AddressOf ButtonClearSubject_Click
        AddHandler ButtonClose.Click,
            AddressOf ButtonClose_Click

    End Sub

    Private Shared Function CreateFieldLabel(
        controlName As String,
        caption As String
    ) As Label

        Dim ResultLabel As New Label()
        ResultLabel.Name = controlName
        ResultLabel.Text = caption
        ' Fill docking with MiddleLeft alignment centres the caption vertically against the text
        ' box in the same table row.
        ResultLabel.Dock = DockStyle.Fill
        ResultLabel.AutoSize = True
        ResultLabel.TextAlign = ContentAlignment.MiddleLeft
        ResultLabel.Margin = New Padding(6, 8, 6, 8)
        Return ResultLabel

    End Function

    Private Shared Function CreateTextBox(
        controlName As String,
        maximumLength As Integer
    ) As TextBox

        Dim ResultTextBox As New TextBox()
        ResultTextBox.Name = controlName
        ' Fill docking makes each box as wide as its column, or its spanned columns.
        ResultTextBox.Dock = DockStyle.Fill
        ResultTextBox.Margin = New Padding(6)
        ResultTextBox.MaxLength = maximumLength
        ResultTextBox.BorderStyle = BorderStyle.FixedSingle
        Return ResultTextBox

    End Function

    Private Shared Function CreateCommandButton(
        controlName As String,
        caption As String
    ) As Button

        Dim ResultButton As New Button()
        ResultButton.Name = controlName
        ResultButton.Text = caption
        ' AutoSize grows the button to fit its caption, while MinimumSize keeps it at least 110 by
        ' 38, so short captions such as Add share a common size. The 8 px right margin spaces the
        ' buttons apart in the flow panel.
        ResultButton.AutoSize = True
        ResultButton.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ResultButton.MinimumSize = New Size(110, 38)
        ResultButton.Margin = New Padding(0, 0, 8, 0)
        ResultButton.Padding = New Padding(12, 4, 12, 4)
        ' Visual-style drawing is turned off so the BackColor values set in CreateCommandButtons
        ' are actually painted.
        ResultButton.UseVisualStyleBackColor = False
        Return ResultButton

    End Function

    Private Sub FormSubjectsManager_Load(
        sender As Object,
        e As EventArgs
    )

        ' Any failure while loading or clearing is reported and the window closes, because without
        ' its list the form has nothing to edit.
        Try

            LoadSubjects()
            ' Runs after LoadSubjects so the form opens in add mode, with no row selected and
            ' focus in the name box.
            ClearSubjectFields()

        Catch ex As Exception

            MessageBox.Show(
                Me,
                OMRMessageBoxText.F(
                    "M098",
                    "The subjects could not be loaded.\n\n{0}",
                    ex.Message),
                OMRMessageBoxText.T("M099", "Subjects Manager"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)

            Close()

        End Try

    End Sub

    Private Sub LoadSubjects()

        ' The repository is queried before the grid is cleared, so if the query throws, the
        ' existing rows stay on screen and the exception passes to the caller.
        Dim ActiveSubjects = SubjectRepository.GetActiveSubjects()

        DataGridViewSubjects.Rows.Clear()

        For Each CurrentSubject In ActiveSubjects

            Dim NewRowIndex As Integer

            NewRowIndex = DataGridViewSubjects.Rows.Add(
                CurrentSubject.SubjectID,
                CurrentSubject.SubjectName,
                If(CurrentSubject.SubjectCode, String.Empty),
                If(CurrentSubject.SubjectDescription, String.Empty))

            ' The whole record is kept in the row's Tag. DataGridViewSubjects_SelectionChanged
            ' reads it from there instead of rebuilding it from cell text.
            DataGridViewSubjects.Rows(NewRowIndex).Tag = CurrentSubject

        Next

        ' Leaves no row highlighted after a reload; the SelectionChanged event this raises sees
        ' zero rows and returns at once.
        DataGridViewSubjects.ClearSelection()
        ' Example: three active subjects give "Active subjects: 3".
        LabelSubjectsStatus.Text =
            $"Active subjects: {ActiveSubjects.Count}"

    End Sub

    Private Sub DataGridViewSubjects_SelectionChanged(
        sender As Object,
        e As EventArgs
    )

        Dim SelectedSubject As SubjectRecord

        ' An empty selection returns without touching _selectedSubject or the fields; resetting
        ' them is left to ClearSubjectFields.
        If DataGridViewSubjects.SelectedRows.Count = 0 Then
            Return
        End If

        ' TryCast yields Nothing for a row whose Tag holds no SubjectRecord, and such a row is
        ' ignored.
        SelectedSubject =
            TryCast(
                DataGridViewSubjects.SelectedRows(0).Tag,
                SubjectRecord)

        If SelectedSubject Is Nothing Then
            Return
        End If

        _selectedSubject = SelectedSubject

        TextBoxSubjectName.Text = SelectedSubject.SubjectName
        TextBoxSubjectCode.Text =
            If(SelectedSubject.SubjectCode, String.Empty)
        TextBoxSubjectDescription.Text =
            If(SelectedSubject.SubjectDescription, String.Empty)

        ' Switches to edit mode. Add is disabled so edited text cannot be saved as a new subject
        ' until Clear or Ctrl+N resets the form.
        ButtonAddSubject.Enabled = False
        ButtonUpdateSubject.Enabled = True
        ButtonDeactivateSubject.Enabled = True

    End Sub

    Private Sub ButtonAddSubject_Click(
        sender As Object,
        e As EventArgs
    )

        Try

            Dim NewSubjectID As Integer

            ' The form does not check the raw text box contents. An ArgumentException or
            ' InvalidOperationException from this call is shown as a warning, and the entered text
            ' stays in place.
            NewSubjectID = SubjectRepository.AddSubject(
                TextBoxSubjectName.Text,
                TextBoxSubjectCode.Text,
                TextBoxSubjectDescription.Text)

            ' The subject is already saved at this point. A reload failure therefore gets its own
            ' message instead of reaching the outer catch, which would report the add as failed,
            ' and the fields are still cleared and the success message shown.
            Try

                LoadSubjects()

            Catch LoadException As Exception

                MessageBox.Show(
                    Me,
                    OMRMessageBoxText.F(
                        "M098",
                        "The subjects could not be loaded.\n\n{0}",
                        LoadException.Message),
                    OMRMessageBoxText.T("M099", "Subjects Manager"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)

            End Try

            ClearSubjectFields()

            MessageBox.Show(
                Me,
                OMRMessageBoxText.F(
                    "M100",
                    "The subject was added successfully. ID: {0}",
                    NewSubjectID),
                OMRMessageBoxText.T("M099", "Subjects Manager"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

        Catch ValidationException As ArgumentException

            ' Validation failures keep the entered text so the user can correct it;
            ' ShowValidationMessage returns focus to the name box.
            ShowValidationMessage(ValidationException.Message)

        Catch ValidationException As InvalidOperationException

            ShowValidationMessage(ValidationException.Message)

        Catch ex As Exception

            ' Any other exception is shown with its own message under an introductory line.
            ShowDatabaseError(
                OMRMessageBoxText.T(
                    "M158",
                    "The subject could not be added."),
                ex)

        End Try

    End Sub

    Private Sub ButtonUpdateSubject_Click(
        sender As Object,
        e As EventArgs
    )

        Dim SelectedID As Integer

        ' Guards the case where no row has been selected since the last clear. The ID is read from
        ' the stored record, not from the current grid selection.
        If _selectedSubject Is Nothing Then

            ShowValidationMessage(
                OMRMessageBoxText.T(
                    "M156",
                    "Select a subject before updating."))
            Return

        End If

        SelectedID = _selectedSubject.SubjectID

        Try

            ' The form's current text replaces all three fields of the chosen subject. On a
            ' validation warning the form stays in edit mode with the text intact.
            SubjectRepository.UpdateSubject(
                SelectedID,
                TextBoxSubjectName.Text,
                TextBoxSubjectCode.Text,
                TextBoxSubjectDescription.Text)

            ' A reload failure here is not caught separately; it reaches the general catch below
            ' and is shown with the update-failure text.
            LoadSubjects()
            ClearSubjectFields()

            MessageBox.Show(
                Me,
                OMRMessageBoxText.T(
                    "M101",
                    "The subject was updated successfully."),
                OMRMessageBoxText.T("M099", "Subjects Manager"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

        Catch ValidationException As ArgumentException

            ShowValidationMessage(ValidationException.Message)

        Catch ValidationException As InvalidOperationException

            ShowValidationMessage(ValidationException.Message)

        Catch ex As Exception

            ShowDatabaseError(
                OMRMessageBoxText.T(
                    "M159",
                    "The subject could not be updated."),
                ex)

        End Try

    End Sub

    Private Sub ButtonDeactivateSubject_Click(
        sender As Object,
        e As EventArgs
    )

        Dim SelectedID As Integer
        Dim Response As DialogResult

        If _selectedSubject Is Nothing Then

            ShowValidationMessage(
                OMRMessageBoxText.T(
                    "M157",
                    "Select a subject before deactivating."))
            Return

        End If

        SelectedID = _selectedSubject.SubjectID

        ' Button2 (No) is the default, so pressing Enter dismisses the prompt without
        ' deactivating. The name in the prompt comes from the stored record, so unsaved edits in
        ' the text box do not change it.
        Response = MessageBox.Show(
            Me,
            OMRMessageBoxText.F(
                "M102",
                "Deactivate '{0}'?\n\n" &
                "The subject will not be deleted from the database.",
                _selectedSubject.SubjectName),
            OMRMessageBoxText.T("M004", "Confirm Deactivation"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2)

        ' Any answer other than Yes, including closing the box, leaves the subject and the form
        ' unchanged.
        If Response <> DialogResult.Yes Then
            Return
        End If

        Try

            SubjectRepository.DeactivateSubject(SelectedID)

            ' On success the grid is reloaded and the form returns to add mode before the
            ' confirmation message appears.
            LoadSubjects()
            ClearSubjectFields()

            MessageBox.Show(
                Me,
                OMRMessageBoxText.T(
                    "M103",
                    "The subject was deactivated successfully."),
                OMRMessageBoxText.T("M099", "Subjects Manager"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)

        Catch ValidationException As InvalidOperationException

            ' Here only InvalidOperationException becomes a warning; any other exception type
            ' falls through to the general error branch below.
            ShowValidationMessage(ValidationException.Message)

        Catch ex As Exception

            ShowDatabaseError(
                OMRMessageBoxText.T(
                    "M160",
                    "The subject could not be deactivated."),
                ex)

        End Try

    End Sub

    Private Sub ButtonClearSubject_Click(
        sender As Object,
        e As EventArgs
    )

        ClearSubjectFields()

    End Sub

    Private Sub ButtonClose_Click(
        sender As Object,
        e As EventArgs
    )

        ' In a modal dialog, the DialogResult set on this button ends the dialog as well.
        Close()

    End Sub

    Private Sub ClearSubjectFields()

        ' The stored record is dropped first, so the SelectionChanged event that ClearSelection
        ' raises finds no rows and leaves it at Nothing.
        _selectedSubject = Nothing

        TextBoxSubjectName.Clear()
        TextBoxSubjectCode.Clear()
        TextBoxSubjectDescription.Clear()
        DataGridViewSubjects.ClearSelection()

        ButtonAddSubject.Enabled = True
        ButtonUpdateSubject.Enabled = False
        ButtonDeactivateSubject.Enabled = False

        ' Focus moves to the name box so that typing a new subject can start at once.
        TextBoxSubjectName.Focus()

    End Sub

    Private Sub FormSubjectsManager_KeyDown(
        sender As Object,
        e As KeyEventArgs
    )

        ' Marking the key handled and suppressed stops Escape from also reaching the focused
        ' control after the form closes.
        If e.KeyCode = Keys.Escape Then

            Close()
            e.Handled = True
            e.SuppressKeyPress = True
            Return

        End If

        ' Ctrl+N starts a new entry by clearing the fields, just as the Clear button does.
        If e.Control AndAlso e.KeyCode = Keys.N Then

            ClearSubjectFields()
            e.Handled = True
            e.SuppressKeyPress = True

        End If

    End Sub

    ''' <summary>
    ''' Used by the selection guards and the validation catches. The warning icon sets it apart from
    ''' ShowDatabaseError, and refocusing the name box puts the user back at the first field.
    ''' </summary>
    Private Sub ShowValidationMessage(messageText As String)

        MessageBox.Show(
            Me,
            messageText,
            OMRMessageBoxText.T("M099", "Subjects Manager"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning)

        TextBoxSubjectName.Focus()

    End Sub

    Private Sub ShowDatabaseError(
        introductoryMessage As String,
        exception As Exception
    )

        ' Example: "The subject could not be added." is followed by a blank line and then the
        ' exception's own message.
        MessageBox.Show(
            Me,
            introductoryMessage & Environment.NewLine &
            Environment.NewLine & exception.Message,
            OMRMessageBoxText.T("M099", "Subjects Manager"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)

    End Sub

End Class
