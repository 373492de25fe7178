''' <summary>
''' Lists the active students and adds, updates and deactivates them through StudentRepository.
''' Opened from the main window's Students Manager button.
''' </summary>
Public Class FormStudentsManager
    Inherits Form

    ''' <summary>
    ''' The record behind the selected grid row, or Nothing in add mode. Update and Deactivate act on
    ''' this record's ID.
    ''' </summary>
    Private _selectedStudent As StudentRecord

    ''' <summary>
    ''' Each control is assigned once in the constructor and is Friend, so other code in the
    ''' assembly can reach it. The six text boxes are passed to StudentRepository in the order
    ''' number, name, seat, grade, class, school, which is not their on-screen order.
    ''' </summary>
    Friend TextBoxStudentNumber As TextBox
    Friend TextBoxStudentName As TextBox
    Friend TextBoxSeatNumber As TextBox
    Friend TextBoxGradeName As TextBox
    Friend TextBoxClassName As TextBox
    Friend TextBoxSchoolName As TextBox
    Friend DataGridViewStudents As DataGridView
    Friend LabelStudentsStatus As Label
    Friend ButtonAddStudent As Button
    Friend ButtonUpdateStudent As Button
    Friend ButtonDeactivateStudent As Button
    Friend ButtonClearStudent As Button
    Friend ButtonClose As Button

    ''' <summary>
    ''' Builds the whole layout in code and attaches the event handlers last. By then every control
    ''' they refer to exists, and an AddHandler on a control still Nothing would throw.
    ''' </summary>
    Public Sub New()
        ' Paired with ResumeLayout(True) at the end, so layout runs once after all controls are
        ' added rather than after each one.
        SuspendLayout()

        Name = "FormStudentsManager"
        Text = "Students Manager"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(820, 540)
        Size = New Size(1000, 680)
        MinimizeBox = False
        ShowIcon = False
        KeyPreview = True
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.WhiteSmoke
        Font = New Font("Segoe UI", 10.0!, FontStyle.Regular, GraphicsUnit.Point)

        ' There are four rows. The details group, status label and buttons size to their content,
        ' and the grid row takes the 100% remainder, so resizing the form only grows or shrinks
        ' the grid.
        Dim mainLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(12)
        }
        mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim detailsGroup As New GroupBox() With {
            .Text = "Student Details",
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .Padding = New Padding(12, 18, 12, 12),
            .BackColor = Color.White
        }
        Dim detailsLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 4,
            .RowCount = 3
        }
        ' The percentages sum to 100, with narrow caption columns at 0 and 2 and wide text box
        ' columns at 1 and 3.
        detailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.0!))
        detailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0!))
        detailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.0!))
        detailsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0!))

        ' AddField puts the caption in the given column and the box in the next one, so columns 0
        ' and 2 give two caption and box pairs per row over three rows. The number is MaxLength:
        ' for example, no more than 150 characters can be typed as a name.
        TextBoxStudentName = AddField(detailsLayout, "Student Name", 150, 0, 0)
        TextBoxStudentNumber = AddField(detailsLayout, "Student Number", 50, 2, 0)
        TextBoxGradeName = AddField(detailsLayout, "Grade", 100, 0, 1)
        TextBoxClassName = AddField(detailsLayout, "Class", 100, 2, 1)
        TextBoxSeatNumber = AddField(detailsLayout, "Seat Number", 50, 0, 2)
        TextBoxSchoolName = AddField(detailsLayout, "School", 150, 2, 2)
        detailsGroup.Controls.Add(detailsLayout)
        mainLayout.Controls.Add(detailsGroup, 0, 0)

        DataGridViewStudents = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .BackgroundColor = Color.White,
            .ReadOnly = True,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoGenerateColumns = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Rows.Add in LoadStudents fills these columns by position: number, name, grade, class,
        ' seat, school.
        For Each headerText As String In {"Number", "Student Name", "Grade", "Class", "Seat", "School"}
            ' AutoGenerateColumns is False, so these six are the only columns the grid has.
            DataGridViewStudents.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = headerText})
        Next
        mainLayout.Controls.Add(DataGridViewStudents, 0, 1)

        LabelStudentsStatus = New Label() With {
            .Text = "Active students: 0",
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .ForeColor = Color.DimGray,
            .Margin = New Padding(3, 6, 3, 8)
        }
        mainLayout.Controls.Add(LabelStudentsStatus, 0, 2)

        Dim buttonPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True}
        ButtonAddStudent = AddButton(buttonPanel, "Add", Color.Honeydew)
        ButtonUpdateStudent = AddButton(buttonPanel, "Update", Color.LightCyan)
        ButtonDeactivateStudent = AddButton(buttonPanel, "Deactivate", Color.MistyRose)
        ButtonClearStudent = AddButton(buttonPanel, "Clear", SystemColors.Control)
        ButtonClose = AddButton(buttonPanel, "Close", SystemColors.Control)
        ' Pressing Escape triggers CancelButton, which closes the form just as clicking Close
        ' does.
        ButtonClose.DialogResult = DialogResult.Cancel
        CancelButton = ButtonClose
        mainLayout.Controls.Add(buttonPanel, 0, 3)

        Controls.Add(mainLayout)
        ResumeLayout(True)

        AddHandler Load, AddressOf FormStudentsManager_Load
        AddHandler DataGridViewStudents.SelectionChanged, AddressOf DataGridViewStudents_SelectionChanged
        AddHandler ButtonAddStudent.Click, AddressOf ButtonAddStudent_Click
        AddHandler ButtonUpdateStudent.Click, AddressOf ButtonUpdateStudent_Click
        AddHandler ButtonDeactivateStudent.Click, AddressOf ButtonDeactivateStudent_Click
        ' Clear only returns the editor to add mode and does not reload the grid.
        AddHandler ButtonClearStudent.Click, Sub() ClearStudentFields()
        AddHandler ButtonClose.Click, Sub() Close()
    End Sub

    ''' <summary>
    ''' Returns the text box so the caller can keep it in a field. The caption label is added to the
    ''' layout but not returned.
    ''' </summary>
    Private Shared Function AddField(layout As TableLayoutPanel, caption As String, maximumLength As Integer,
                                     column As Integer, row As Integer) As TextBox
        layout.Controls.Add(New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft
        }, column, row)
        Dim fieldTextBox As New TextBox() With {
            .Dock = DockStyle.Fill,
            .MaxLength = maximumLength,
            .BorderStyle = BorderStyle.FixedSingle
        }
        layout.Controls.Add(fieldTextBox, column + 1, row)
        Return fieldTextBox
    End Function

    ''' <summary>
    ''' UseVisualStyleBackColor is False so the given BackColor is drawn. AutoSize lets a button
    ''' grow past the 110 by 38 minimum for a longer caption.
    ''' </summary>
    Private Shared Function AddButton(panel As FlowLayoutPanel, caption As String, backColorValue As Color) As Button
        Dim commandButton As New Button() With {
            .Text = caption,
            .AutoSize = True,
            .MinimumSize = New Size(110, 38),
            .BackColor = backColorValue,
            .UseVisualStyleBackColor = False
        }
        panel.Controls.Add(commandButton)
        Return commandButton
    End Function

    Private Sub FormStudentsManager_Load(sender As Object, e As EventArgs)
        ' The load runs before ClearStudentFields, so the form opens in add mode over a filled
        ' grid. A failed first load shows the error and closes the form instead of leaving an
        ' empty editor open.
        Try
            LoadStudents()
            ClearStudentFields()
        Catch ex As Exception
            ShowError("The students could not be loaded.", ex)
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' Friend, so it can be called from outside the form too. Each row's Tag holds its
    ''' StudentRecord, which SelectionChanged reads back. It does not reset the editor, so callers
    ''' follow it with ClearStudentFields.
    ''' </summary>
    Friend Sub LoadStudents()
        ' Students are read before the grid is cleared, so a failed read leaves the old rows.
        Dim activeStudents = StudentRepository.GetActiveStudents()

        DataGridViewStudents.Rows.Clear()
        For Each student In activeStudents
            ' Null optional values become empty strings, while StudentName is passed unchanged.
            Dim rowIndex As Integer = DataGridViewStudents.Rows.Add(
                If(student.StudentNumber, String.Empty),
                student.StudentName,
                If(student.GradeName, String.Empty),
                If(student.ClassName, String.Empty),
                If(student.SeatNumber, String.Empty),
                If(student.SchoolName, String.Empty))
            DataGridViewStudents.Rows(rowIndex).Tag = student
        Next

        ' Leaves no row selected after the refill, so no row appears to be the current record.
        DataGridViewStudents.ClearSelection()
        ' Overwrites any earlier note, so each button handler appends its note only after calling
        ' this. For example, 12 active students and a new ID of 57 give "Active students: 12  •
        ' Student added (ID 57)."
        LabelStudentsStatus.Text = $"Active students: {activeStudents.Count}"
    End Sub

    Private Sub DataGridViewStudents_SelectionChanged(sender As Object, e As EventArgs)
        ' An empty selection returns without clearing _selectedStudent or the fields, so losing
        ' the selection alone does not leave edit mode.
        If DataGridViewStudents.SelectedRows.Count = 0 Then Return

        Dim student As StudentRecord = TryCast(DataGridViewStudents.SelectedRows(0).Tag, StudentRecord)
        ' A row whose Tag is not a StudentRecord is ignored and leaves the editor unchanged.
        If student Is Nothing Then Return

        _selectedStudent = student
        TextBoxStudentNumber.Text = If(student.StudentNumber, String.Empty)
        TextBoxStudentName.Text = student.StudentName
        TextBoxSeatNumber.Text = If(student.SeatNumber, String.Empty)
        TextBoxGradeName.Text = If(student.GradeName, String.Empty)
        TextBoxClassName.Text = If(student.ClassName, String.Empty)
        TextBoxSchoolName.Text = If(student.SchoolName, String.Empty)

        ' Edit mode: only Update and Deactivate stay enabled until ClearStudentFields restores add
        ' mode.
        ButtonAddStudent.Enabled = False
        ButtonUpdateStudent.Enabled = True
        ButtonDeactivateStudent.Enabled = True
    End Sub

    Private Sub ButtonAddStudent_Click(sender As Object, e As EventArgs)
        ' The raw text box values go to the repository unchecked. An ArgumentException or
        ' InvalidOperationException from it is shown as a warning with its own message, and any
        ' other failure is shown as an error. On any failure the reload and clear are skipped, so
        ' the typed values stay for correction.
        Try
            Dim newStudentID As Integer = StudentRepository.AddStudent(
                TextBoxStudentNumber.Text,
                TextBoxStudentName.Text,
                TextBoxSeatNumber.Text,
                TextBoxGradeName.Text,
                TextBoxClassName.Text,
                TextBoxSchoolName.Text)
            LoadStudents()
            ClearStudentFields()
            ' The note is appended only after LoadStudents has reset the label text.
            LabelStudentsStatus.Text &= $"  •  Student added (ID {newStudentID})."
        Catch ex As ArgumentException
            ShowValidationMessage(ex.Message)
        Catch ex As InvalidOperationException
            ShowValidationMessage(ex.Message)
        Catch ex As Exception
            ShowError("The student could not be added.", ex)
        End Try
    End Sub

    Private Sub ButtonUpdateStudent_Click(sender As Object, e As EventArgs)
        ' The button is disabled in add mode, but this guard still stops a call when no record is
        ' selected.
        If _selectedStudent Is Nothing Then
            ShowValidationMessage("Select a student before updating.")
            Return
        End If

        Try
            ' Sends the ID of the selected record with the current text of all six boxes, so every
            ' value is passed whether it was edited or not.
            StudentRepository.UpdateStudent(
                _selectedStudent.StudentID,
                TextBoxStudentNumber.Text,
                TextBoxStudentName.Text,
                TextBoxSeatNumber.Text,
                TextBoxGradeName.Text,
                TextBoxClassName.Text,
                TextBoxSchoolName.Text)
            LoadStudents()
            ClearStudentFields()
            LabelStudentsStatus.Text &= "  •  Student updated."
        Catch ex As ArgumentException
            ShowValidationMessage(ex.Message)
        Catch ex As InvalidOperationException
            ShowValidationMessage(ex.Message)
        Catch ex As Exception
            ShowError("The student could not be updated.", ex)
        End Try
    End Sub

    Private Sub ButtonDeactivateStudent_Click(sender As Object, e As EventArgs)
        If _selectedStudent Is Nothing Then
            ShowValidationMessage("Select a student before deactivating.")
            Return
        End If

        ' The default button is No, so pressing Enter does not deactivate.
        If MessageBox.Show(Me,
                           OMRMessageBoxText.F("StudentsManager.ConfirmDeactivate",
                                               "Deactivate '{0}'?\n\nThe student will not be deleted from the database.",
                                               _selectedStudent.StudentName),
                           OMRMessageBoxText.T("M004", "Confirm Deactivation"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            ' Any answer other than Yes, including closing the dialog, cancels the deactivation.
            Return
        End If

        ' Only an InvalidOperationException is shown as a warning here. Any other failure, an
        ' ArgumentException included, goes to the error dialog.
        Try
            StudentRepository.DeactivateStudent(_selectedStudent.StudentID)
            ' Reloads the grid and the count, then returns the editor to add mode.
            LoadStudents()
            ClearStudentFields()
            LabelStudentsStatus.Text &= "  •  Student deactivated."
        Catch ex As InvalidOperationException
            ShowValidationMessage(ex.Message)
        Catch ex As Exception
            ShowError("The student could not be deactivated.", ex)
        End Try
    End Sub

    Private Sub ClearStudentFields()
        ' Cleared first, so Update and Deactivate have no record to act on once add mode is shown.
        _selectedStudent = Nothing

        TextBoxStudentNumber.Clear()
        TextBoxStudentName.Clear()
        TextBoxSeatNumber.Clear()
        TextBoxGradeName.Clear()
        TextBoxClassName.Clear()
        TextBoxSchoolName.Clear()
        ' Any SelectionChanged raised here finds no selected row and returns, so it cannot refill
        ' the fields just cleared.
        DataGridViewStudents.ClearSelection()

        ButtonAddStudent.Enabled = True
        ButtonUpdateStudent.Enabled = False
        ButtonDeactivateStudent.Enabled = False
        ' Focus moves to the name field, ready for the next entry.
        TextBoxStudentName.Focus()
    End Sub

    ''' <summary>
    ''' Used for problems the user can correct. Focus then returns to the name field.
    ''' </summary>
    Private Sub ShowValidationMessage(messageText As String)
        MessageBox.Show(Me, messageText, OMRMessageBoxText.T("StudentsManager.Title", "Students Manager"),
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
        TextBoxStudentName.Focus()
    End Sub

    ''' <summary>
    ''' The message is the introduction, a blank line, then the exception's message, for example
    ''' "The student could not be added." above the repository's text.
    ''' </summary>
    Private Sub ShowError(introductoryMessage As String, exception As Exception)
        MessageBox.Show(Me, introductoryMessage & Environment.NewLine & Environment.NewLine & exception.Message,
                        OMRMessageBoxText.T("StudentsManager.Title", "Students Manager"),
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
