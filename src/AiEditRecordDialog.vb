Partial Friend NotInheritable Class AiEditRecordDialog
	Inherits Form

	Private ReadOnly isStudent As Boolean

	Public ReadOnly Property EditedText As String
		Get
			' The text is returned as typed, without trimming, so leading and trailing spaces are
			' kept.
			Return editor.Text
		End Get
	End Property

	''' <summary>The corrected answer for question rows (True/False). Never used for student rows.</summary>
	Public ReadOnly Property EditedAnswer As Boolean?
		Get
			If isStudent Then
				Return Nothing
			Else
				' SelectedIndex 0 = "True", 1 = "False" — must match the order of items added in the constructor.
				Return (cboAnswer.SelectedIndex = 0)
			End If
		End Get
	End Property

	''' <param name="initialText">The current text to start editing from.</param>
	''' <param name="initialAnswer">Current answer for question rows (ignored for student rows).</param>
	''' <param name="studentMode">When True the dialog is configured as a student-name editor
	''' (single-line, no answer control). When False it is configured as a question editor
	''' (multi-line, with answer combo).</param>
	Public Sub New(initialText As String, initialAnswer As Boolean?, studentMode As Boolean)
		isStudent = studentMode
		Text = If(studentMode, "Edit Student Name", "Edit True/False Question")
		StartPosition = FormStartPosition.CenterParent
		FormBorderStyle = FormBorderStyle.FixedDialog
		MaximizeBox = False : MinimizeBox = False
		ClientSize = New Size(620, If(studentMode, 177, 236))
		Font = New Font("Segoe UI", 10)

		' Label for the editor field
		Dim lblEdit As New Label() With {
		.Text = If(studentMode, "Student name (keep exactly as shown in the source):", "Question statement:"),
		.Left = 18, .Top = 15, .AutoSize = True
	}
		Controls.Add(lblEdit)

		' Text editor — single line for students, multi-line for questions
		editor.Left = 18 : editor.Top = 44 : editor.Width = 583 : editor.Height = If(studentMode, 39, 80)
		editor.Text = initialText
		editor.Multiline = Not studentMode
		editor.ScrollBars = If(studentMode, ScrollBars.None, ScrollBars.Vertical)
		Controls.Add(editor)

		' Answer dropdown — only relevant for true/false questions
		If Not studentMode Then
			Dim lblAns As New Label() With {.Text = "Correct answer:", .Left = 18, .Top = 139, .AutoSize = True}
			Controls.Add(lblAns)
			cboAnswer.Left = 155 : cboAnswer.Top = 135 : cboAnswer.Width = 150
			' DropDownList allows no free typing, so after the initial selection SelectedIndex
			' stays 0 or 1.
			cboAnswer.DropDownStyle = ComboBoxStyle.DropDownList
			cboAnswer.Items.AddRange(New Object() {"True", "False"})
			' A missing answer is treated as False
			cboAnswer.SelectedIndex = If(initialAnswer.GetValueOrDefault(), 0, 1)
			Controls.Add(cboAnswer)
		End If

		' Save keeps DialogResult None so a click does not close the dialog by itself; the handler
		' below can then keep it open when validation fails, and sets OK only after the text
		' passes.
		Dim btnOK = New Button() With {.Text = "Save", .DialogResult = DialogResult.None, .Left = 396, .Top = If(studentMode, 120, 184), .Width = 96, .Height = 33}
		Dim btnCancel = New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 505, .Top = If(studentMode, 120, 184), .Width = 96, .Height = 33}
		Controls.AddRange(New Control() {btnOK, btnCancel})

		AddHandler btnOK.Click, Sub(s, e)
									' Whitespace-only text is rejected as well as empty text.
									' Enter reaches this check too, through AcceptButton.
									If String.IsNullOrWhiteSpace(editor.Text) Then
										AiWizardLocalization.Show("Text cannot be empty.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
										Exit Sub
									End If
									DialogResult = DialogResult.OK : Close()
								End Sub

		AiWizardLocalization.Apply(Me)
		AcceptButton = btnOK
		' Escape or Cancel closes with DialogResult.Cancel and skips validation, so callers should
		' read EditedText only after OK.
		CancelButton = btnCancel
	End Sub
End Class
