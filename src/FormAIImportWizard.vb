' Hosts a wizard window that builds a prompt for an outside AI chat, takes back the JSON it
' answers with, and lets the teacher review the rows before saving them to a file or passing them
' to a database callback. The prompt box holds the teacher's free-text request followed by a
' generated instruction block between two marker lines. That block is rebuilt from the selected
' data type and image option whenever either changes, while the request part is kept. Pasted or
' opened JSON is unwrapped, parsed and checked against the selected type into a local list, and it
' replaces the review list only when the whole document parses. ValidateRows then recomputes each
' row's status from the object stored in its Tag, and saving, the Add to Database button and the
' payload all consider only rows that are checked and marked Ready. The _syncing flag makes the
' type and image handlers ignore events while code changes those controls itself.
Imports System.Drawing
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public Class FormAIImportWizard
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The two marker lines bracket the generated instructions. UserRequestOnly and OpenPrompt find
    ''' the block by an ordinal search for ContractStart, so if a prompt was saved with different
    ''' marker text, its old block would stay inside the request.
    ''' </summary>
    Private Const ContractStart As String = "----- AUTOMATIC JSON INSTRUCTIONS (KEEP THIS SECTION) -----"
    Private Const ContractEnd As String = "----- END AUTOMATIC JSON INSTRUCTIONS -----"
    ''' <summary>
    ''' 10 * 1024 * 1024 = 10,485,760 bytes. OpenJson compares it with the file length, and
    ''' LoadJsonText compares it with the UTF-8 byte count of the text.
    ''' </summary>
    Private Const MaxJsonBytes As Long = 10 * 1024 * 1024
    ''' <summary>
    ''' Upper bound on the length of the students or questions array in one load. The error text in
    ''' LoadJsonText repeats the number 5000, so both must change together.
    ''' </summary>
    Private Const MaxRows As Integer = 5000

    ''' <summary>
    ''' Palette shared by the header, the buttons and the row colouring. _cRed and _cInk are also
    ''' the fore colours that ValidateRows gives to rejected rows and to Ready rows.
    ''' </summary>
    Private ReadOnly _cInk As Color = Color.FromArgb(32, 42, 56)
    Private ReadOnly _cMuted As Color = Color.FromArgb(100, 113, 133)
    Private ReadOnly _cBg As Color = Color.FromArgb(246, 248, 252)
    Private ReadOnly _cBlue As Color = Color.FromArgb(62, 86, 205)
    Private ReadOnly _cGreen As Color = Color.FromArgb(28, 165, 85)
    Private ReadOnly _cRed As Color = Color.FromArgb(219, 65, 68)
    Private ReadOnly _cPink As Color = Color.FromArgb(225, 101, 153)
    ''' <summary>
    ''' Data type picker. The handlers treat its selected index as an AiImportKind value.
    ''' </summary>
    Private ReadOnly cboType As New ComboBox()
    ''' <summary>
    ''' Both radio buttons sit in the same flow panel, so checking one unchecks the other, and each
    ''' switch raises CheckedChanged on both.
    ''' </summary>
    Private ReadOnly optImages, optNoImages As New RadioButton()
    ''' <summary>
    ''' AdjustForKind shows these batch labels and boxes only in student mode. Their trimmed text
    ''' becomes the school, grade and section of the payload.
    ''' </summary>
    Private ReadOnly lblStudentGroup As Label = UiLabel("STUDENT BATCH DETAILS", 10, True)
    Private ReadOnly lblSchool As Label = UiLabel("School", 9.5, False)
    Private ReadOnly lblGrade As Label = UiLabel("Grade", 9.5, False)
    Private ReadOnly lblSection As Label = UiLabel("Class / Section", 9.5, False)
    Private ReadOnly txtSchool, txtGrade, txtSection As New TextBox()
    ''' <summary>
    ''' Holds the request and the generated block together. Code finds the block again by searching
    ''' for ContractStart.
    ''' </summary>
    Private ReadOnly txtPrompt As New TextBox()
    Private ReadOnly lstPreview As New ListView()
    Private ReadOnly lblStatus, lblCount, lblSourceHelp As New Label()
    Private ReadOnly btnExportTemplate, btnSavePrompt, btnLoadPrompt, btnCopy, btnPaste, btnOpen As New Button()
    Private ReadOnly btnEdit, btnRemove, btnSelectAll, btnSaveReviewed, btnAddDatabase, btnClose As New Button()
    ''' <summary>
    ''' Currently selected data type. Every generator, parser and validator below reads it, and it
    ''' changes only in TypeChanged, after any needed confirmation.
    ''' </summary>
    Private _kind As AiImportKind = AiImportKind.Students
    ''' <summary>
    ''' Raised while code changes cboType or the radio buttons, so that TypeChanged and
    ''' ImageSourceChanged ignore the events those changes raise.
    ''' </summary>
    Private _syncing As Boolean
    Private _hasData As Boolean
    ''' <summary>
    ''' Callback supplied by the caller. CommitDatabase sends it the reviewed payload and treats
    ''' True as saved and False as rejected.
    ''' </summary>
    Private _databaseImporter As Func(Of AiImportPayload, Boolean)
    ''' <summary>
    ''' Kinds for which Add to Database may be enabled. Only these two are allowed until
    ''' EnableDatabaseImportFor adds more.
    ''' </summary>
    Private ReadOnly _databaseKinds As New HashSet(Of AiImportKind) From {
        AiImportKind.Students, AiImportKind.TrueFalse
    }

    ''' <summary>
    ''' Widens the set of kinds the Add to Database button accepts, then recomputes the button
    ''' states. Essay is turned away before anything else, and Students and TrueFalse are already in
    ''' the set, so only the remaining kinds are ever added. Adding the same kind twice leaves the
    ''' HashSet unchanged.
    ''' </summary>
    Public Sub EnableDatabaseImportFor(ByVal kind As AiImportKind)
        If kind = AiImportKind.Essay Then Return
        If kind <> AiImportKind.Students AndAlso kind <> AiImportKind.TrueFalse Then
            _databaseKinds.Add(kind)
        End If
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Setting the importer recomputes the button states at once. A caller that connects it after
    ''' rows are loaded sees Add to Database become available without reloading.
    ''' </summary>
    Public Property DatabaseImporter() As Func(Of AiImportPayload, Boolean)
        Get
            Return _databaseImporter
        End Get
        Set(ByVal value As Func(Of AiImportPayload, Boolean))
            _databaseImporter = value
            UpdateActionState()
        End Set
    End Property

    ''' <summary>
    ''' Builds the controls first, because every later step reads or writes them. _syncing is raised
    ''' while the initial selection is made, so the handlers wired in BuildUi do not run against a
    ''' half-set form; index 0 matches the Students default of _kind. The prompt is then seeded with
    ''' that kind's default request and contract, and AdjustForKind sets up the student fields and
    ''' the preview columns.
    ''' </summary>
    Public Sub New()
        BuildUi()
        _syncing = True
        cboType.SelectedIndex = 0
        optImages.Checked = True
        optNoImages.Checked = False
        _syncing = False
        txtPrompt.Text = DefaultUserRequest(_kind) & Environment.NewLine & Environment.NewLine & GenerateContract()
        AdjustForKind()
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Creates an auto-sized label in the wizard's ink colour. The size and isBold arguments
    ''' default to the regular body style, and the function reads no form state.
    ''' </summary>
    Private Shared Function UiLabel(ByVal text As String, Optional ByVal size As Single = 9.5, Optional ByVal isBold As Boolean = False) As Label
        Return New Label With {
            .Text = text, .Font = New Font("Segoe UI", size, If(isBold, FontStyle.Bold, FontStyle.Regular)),
            .AutoSize = True, .ForeColor = Color.FromArgb(32, 42, 56),
            .Margin = New Padding(3, 5, 3, 5)}
    End Function

    ''' <summary>
    ''' Gives a button the flat, borderless look used throughout the wizard. An omitted foreground
    ''' arrives as Color.Empty and is turned into white text. AutoSize is turned off so that the
    ''' Width each caller sets after this call holds.
    ''' </summary>
    Private Sub StyleButton(ByVal btn As Button, ByVal caption As String, ByVal fill As Color, Optional ByVal foreground As Color = Nothing)
        btn.Text = caption : btn.Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        btn.BackColor = fill : btn.ForeColor = If(foreground = Color.Empty, Color.White, foreground)
        btn.FlatStyle = FlatStyle.Flat : btn.FlatAppearance.BorderSize = 0
        btn.Cursor = Cursors.Hand : btn.Height = 41 : btn.Margin = New Padding(4)
        btn.AutoSize = False : btn.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code. The root has three rows: a 72-pixel header, a stretching
    ''' body and a 64-pixel footer. The body is split into a fixed 284-pixel step column and a work
    ''' area, and a six-row work table holds the prompt, copy buttons, review list and row actions.
    ''' Event handlers are wired at the end, once every control exists, and localization is applied
    ''' last so it sees the final texts.
    ''' </summary>
    Private Sub BuildUi()
        Text = "AI JSON Import Wizard - OMRSheetDesigner" : StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(1010, 680) : Size = New Size(1220, 810) : BackColor = _cBg : Font = New Font("Segoe UI", 9.5)
        RightToLeft = RightToLeft.No : AutoScaleMode = AutoScaleMode.Dpi
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = _cBg}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 72)) : root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 64)) : Controls.Add(root)
        Dim header As New Panel With {.Dock = DockStyle.Fill, .BackColor = _cInk, .Padding = New Padding(24, 8, 12, 6)}
        Dim title As Label = UiLabel("AI JSON IMPORT WIZARD", 17, True) : title.ForeColor = Color.White : title.Location = New Point(24, 7)
        Dim subtitle As Label = UiLabel("Prepare a prompt, review AI-generated JSON, then approve the records.", 9.2, False)
        subtitle.ForeColor = Color.FromArgb(190, 209, 225) : subtitle.Location = New Point(26, 41)
        header.Controls.AddRange(New Control() {title, subtitle}) : root.Controls.Add(header, 0, 0)
        Dim main As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(15, 12, 15, 7), .ColumnCount = 2, .RowCount = 1}
        main.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 284)) : main.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : root.Controls.Add(main, 0, 1)
        Dim left As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(15), .AutoScroll = True}
        main.Controls.Add(left, 0, 0)
        Dim form As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(1)}
        left.Controls.Add(form)
        ' The left column flows top to bottom without wrapping, so the numbered steps appear in
        ' the order they are added.
        Dim q1 As Label = UiLabel("1  DATA TYPE", 10, True) : q1.Margin = New Padding(3, 8, 3, 8) : form.Controls.Add(q1)
        ' The position of each entry is cast directly to AiImportKind, so this list must stay in
        ' the enum's numeric order.
        cboType.DropDownStyle = ComboBoxStyle.DropDownList : cboType.Items.AddRange(New Object() {"Student Names", "True / False Questions", "Multiple Choice Questions", "Matching Questions", "Fill in the Blank Questions", "Essay Questions"})
        cboType.Font = New Font("Segoe UI", 10) : cboType.Size = New Size(231, 35) : cboType.Margin = New Padding(3, 0, 3, 15) : form.Controls.Add(cboType)
        Dim q2 As Label = UiLabel("2  IMAGE SOURCE", 10, True) : q2.Margin = New Padding(3, 6, 3, 8) : form.Controls.Add(q2)
        optImages.Text = "Uses attached images" : optImages.Width = 234 : optImages.Height = 28
        optNoImages.Text = "No images (text prompt)" : optNoImages.Width = 234 : optNoImages.Height = 28
        form.Controls.Add(optImages) : form.Controls.Add(optNoImages)
        lblSourceHelp.Text = "For student names, images are mandatory. Attach them in your chosen AI service."
        lblSourceHelp.ForeColor = _cMuted : lblSourceHelp.Font = New Font("Segoe UI", 8.7) : lblSourceHelp.Size = New Size(234, 66)
        lblSourceHelp.Margin = New Padding(3, 8, 3, 18) : form.Controls.Add(lblSourceHelp)
        lblStudentGroup.Margin = New Padding(3, 0, 3, 6) : form.Controls.Add(lblStudentGroup)
        ' Only the text boxes get a fixed size and margin; the labels keep the AutoSize set by
        ' UiLabel.
        For Each ctrl As Control In New Control() {lblSchool, txtSchool, lblGrade, txtGrade, lblSection, txtSection}
            If TypeOf ctrl Is TextBox Then ctrl.Width = 231 : ctrl.Height = 29 : ctrl.Margin = New Padding(3, 0, 3, 6)
            form.Controls.Add(ctrl)
        Next
        ' Set after the loop so that the last box gets a wider gap before step 3.
        txtSection.Margin = New Padding(3, 0, 3, 16)
        Dim q3 As Label = UiLabel("3  BLANK JSON TEMPLATE", 10, True) : q3.Margin = New Padding(3, 4, 3, 9) : form.Controls.Add(q3)
        StyleButton(btnExportTemplate, "Download Blank Template", Color.FromArgb(61, 91, 118)) : btnExportTemplate.Width = 232 : form.Controls.Add(btnExportTemplate)
        StyleButton(btnSavePrompt, "Save Prompt...", _cPink) : btnSavePrompt.Width = 232 : btnSavePrompt.Margin = New Padding(4, 12, 4, 4) : form.Controls.Add(btnSavePrompt)
        StyleButton(btnLoadPrompt, "Open Saved Prompt...", Color.FromArgb(93, 105, 122)) : btnLoadPrompt.Width = 232 : form.Controls.Add(btnLoadPrompt)
        Dim note As Label = UiLabel("The program never uploads images or uses a paid AI API. You provide images to your chosen AI tool.", 8.8, False)
        note.ForeColor = _cMuted : note.Size = New Size(236, 81) : note.AutoSize = False : note.Margin = New Padding(3, 18, 3, 6) : form.Controls.Add(note)
        Dim workTable As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(15, 0, 0, 0), .ColumnCount = 1, .RowCount = 6}
        ' Rows, top to bottom: a 42-pixel label, the prompt box taking half the remaining height,
        ' a 53-pixel copy row, a 33-pixel label, the review list taking the other half, and a
        ' 48-pixel actions row.
        workTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 42)) : workTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50)) : workTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 53))
        workTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 33)) : workTable.RowStyles.Add(New RowStyle(SizeType.Percent, 50)) : workTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        main.Controls.Add(workTable, 1, 0)
        Dim promptLabel As Label = UiLabel("PROMPT - write your request above the automatically generated JSON instructions", 10, True)
        promptLabel.Dock = DockStyle.Fill : promptLabel.TextAlign = ContentAlignment.MiddleLeft : workTable.Controls.Add(promptLabel, 0, 0)
        txtPrompt.Dock = DockStyle.Fill : txtPrompt.Multiline = True : txtPrompt.ScrollBars = ScrollBars.Both : txtPrompt.WordWrap = True
        txtPrompt.AcceptsReturn = True : txtPrompt.AcceptsTab = True : txtPrompt.Font = New Font("Consolas", 10) : txtPrompt.BackColor = Color.White
        txtPrompt.ForeColor = _cInk : txtPrompt.BorderStyle = BorderStyle.FixedSingle : workTable.Controls.Add(txtPrompt, 0, 1)
        Dim copyRow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 4, 0, 0)}
        StyleButton(btnCopy, "Copy Prompt", _cGreen) : btnCopy.Width = 140 : StyleButton(btnPaste, "Paste AI JSON", _cBlue) : btnPaste.Width = 155 : StyleButton(btnOpen, "Open JSON File...", _cRed) : btnOpen.Width = 169
        copyRow.Controls.AddRange(New Control() {btnCopy, btnPaste, btnOpen}) : workTable.Controls.Add(copyRow, 0, 2)
        Dim previewLabel As Label = UiLabel("REVIEW - check the rows you want to import (double-click to edit)", 10, True)
        previewLabel.Dock = DockStyle.Fill : previewLabel.TextAlign = ContentAlignment.MiddleLeft : workTable.Controls.Add(previewLabel, 0, 3)
        lstPreview.Dock = DockStyle.Fill : lstPreview.View = View.Details : lstPreview.FullRowSelect = True : lstPreview.GridLines = True
        lstPreview.CheckBoxes = True : lstPreview.MultiSelect = True : lstPreview.HideSelection = False : lstPreview.Font = New Font("Segoe UI", 9.3)
        ' These starting columns are replaced by AdjustForKind, which the constructor calls once
        ' the type is known.
        lstPreview.Columns.Add("#", 42, HorizontalAlignment.Center) : lstPreview.Columns.Add("Student Name", 480) : lstPreview.Columns.Add("Status", 140) : workTable.Controls.Add(lstPreview, 0, 4)
        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Padding = New Padding(0, 3, 0, 0)}
        StyleButton(btnSelectAll, "Select Valid", Color.FromArgb(93, 105, 122)) : btnSelectAll.Width = 122
        StyleButton(btnEdit, "Edit Selected", Color.FromArgb(93, 105, 122)) : btnEdit.Width = 132
        StyleButton(btnRemove, "Remove Selected", Color.FromArgb(93, 105, 122)) : btnRemove.Width = 158
        actions.Controls.AddRange(New Control() {btnSelectAll, btnEdit, btnRemove}) : lblCount.ForeColor = _cMuted : lblCount.AutoSize = True
        lblCount.Text = "0 rows" : lblCount.Margin = New Padding(16, 13, 2, 0) : actions.Controls.Add(lblCount) : workTable.Controls.Add(actions, 0, 5)
        Dim footer As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(18, 7, 18, 7)}
        lblStatus.Text = "Ready. Attach student list images to the AI chat; paste its JSON answer here."
        lblStatus.Font = New Font("Segoe UI", 9.2) : lblStatus.ForeColor = _cMuted : lblStatus.AutoEllipsis = True
        lblStatus.Dock = DockStyle.Fill : lblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' A right-to-left flow puts Close at the far right, followed leftward by Add to Database
        ' and then Save Reviewed JSON, in the order they are added.
        Dim footerButtons As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 540, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        StyleButton(btnClose, "Close", Color.FromArgb(106, 116, 127)) : btnClose.Width = 95
        StyleButton(btnAddDatabase, "Add to Database", _cGreen) : btnAddDatabase.Width = 163
        StyleButton(btnSaveReviewed, "Save Reviewed JSON", _cPink) : btnSaveReviewed.Width = 167
        footerButtons.Controls.AddRange(New Control() {btnClose, btnAddDatabase, btnSaveReviewed})
        ' The button strip is added after the fill label, so it is docked first and the status
        ' label fills only the width that remains.
        footer.Controls.Add(lblStatus) : footer.Controls.Add(footerButtons) : root.Controls.Add(footer, 0, 2)
        AddHandler cboType.SelectedIndexChanged, AddressOf TypeChanged : AddHandler optImages.CheckedChanged, AddressOf ImageSourceChanged
        AddHandler optNoImages.CheckedChanged, AddressOf ImageSourceChanged : AddHandler btnExportTemplate.Click, AddressOf DownloadTemplate
        AddHandler btnSavePrompt.Click, AddressOf SavePrompt : AddHandler btnLoadPrompt.Click, AddressOf OpenPrompt
        AddHandler btnCopy.Click, AddressOf CopyPrompt : AddHandler btnPaste.Click, AddressOf PasteJson : AddHandler btnOpen.Click, AddressOf OpenJson
        AddHandler btnEdit.Click, AddressOf EditSelected : AddHandler btnRemove.Click, AddressOf RemoveSelected : AddHandler btnSelectAll.Click, AddressOf SelectValidRows
        AddHandler btnSaveReviewed.Click, AddressOf SaveReviewedJson : AddHandler btnAddDatabase.Click, AddressOf CommitDatabase : AddHandler btnClose.Click, Sub() Close()
        ' ItemChecked refreshes the button states, so toggling a row's check box enables or
        ' disables saving and import immediately. Double-clicking a row opens the same editor as
        ' the Edit button.
        AddHandler lstPreview.DoubleClick, AddressOf EditSelected : AddHandler lstPreview.ItemChecked, Sub() UpdateActionState()
        ' Runs after every text is set, so all captions pass through localization. AdjustForKind
        ' runs it again after rebuilding the column headers.
        AiWizardLocalization.Apply(Me)
    End Sub

    ''' <summary>
    ''' Maps a kind to the dataType value written into templates, reviewed JSON and default file
    ''' names. LoadJsonText compares the incoming dataType with this value case-sensitively; for
    ''' example, Essay gives "essay" and the template file essay_template.json. An unknown kind
    ''' throws rather than returning an empty name.
    ''' </summary>
    Private Shared Function DataTypeName(ByVal kind As AiImportKind) As String
        Select Case kind
            Case AiImportKind.Students : Return "students"
            Case AiImportKind.TrueFalse : Return "true_false"
            Case AiImportKind.MultipleChoice : Return "multiple_choice"
            Case AiImportKind.Matching : Return "matching"
            Case AiImportKind.FillBlank : Return "fill_blank"
            Case AiImportKind.WordBank : Return "word_bank"
            Case AiImportKind.Essay : Return "essay"
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
    End Function

    ''' <summary>
    ''' Returns the default request placed above the contract, passed through localization.
    ''' TypeChanged compares the prompt's request with the previous kind's default to tell whether
    ''' the teacher wrote their own request. The text returned for a kind must therefore stay the
    ''' same between calls.
    ''' </summary>
    Private Function DefaultUserRequest(ByVal kind As AiImportKind) As String
        Select Case kind
            Case AiImportKind.Students : Return AiWizardLocalization.T("Extract all student names from the attached class-list images. Preserve the exact spelling and original order.")
            Case AiImportKind.TrueFalse : Return AiWizardLocalization.T("Write 10 true/false questions about the history of Vietnam for Grade 5, with the correct answers.")
            Case AiImportKind.MultipleChoice : Return AiWizardLocalization.T("Create 10 four-option multiple choice questions on the requested lesson, with exactly one correct answer per question.")
            Case AiImportKind.Matching : Return AiWizardLocalization.T("Create matching exercises with two lists and explicit correct left/right pairs for each question.")
            Case AiImportKind.FillBlank : Return AiWizardLocalization.T("Create 10 fill-in-the-blank statements, each with exactly one correct missing word. The teacher will combine the selected statements into a shared word pool.")
            Case AiImportKind.WordBank : Return AiWizardLocalization.T("Write 10 word bank questions. Include the available words and the single correct choice for each question.")
            Case AiImportKind.Essay : Return AiWizardLocalization.T("Create 10 essay questions with an optional model answer and a positive whole-number maximum score for each question.")
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Returns the example JSON for the current _kind. It is used both for the downloaded template
    ''' file and as the structure block inside the contract. Its key names are the ones LoadJsonText
    ''' and ParseStructuredQuestion read, so renaming a key here without changing the parser would
    ''' make answers that follow the template fail to load.
    ''' </summary>
    Private Function BlankTemplate() As String
        Select Case _kind
            Case AiImportKind.Students : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""students""," & vbCrLf & "  ""students"": [{ ""name"": """" }]" & vbCrLf & "}"
            Case AiImportKind.TrueFalse : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""true_false""," & vbCrLf & "  ""questions"": [{ ""text"": """", ""correctAnswer"": true }]" & vbCrLf & "}"
            Case AiImportKind.MultipleChoice : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""multiple_choice""," & vbCrLf & "  ""questions"": [{ ""text"": """", ""options"": [" & vbCrLf & "    { ""code"": ""A"", ""text"": """" }," & vbCrLf & "    { ""code"": ""B"", ""text"": """" }" & vbCrLf & "  ], ""correctAnswer"": ""A"" }]" & vbCrLf & "}"
            Case AiImportKind.Matching : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""matching""," & vbCrLf & "  ""questions"": [{ ""text"": ""Match the following"", ""pairs"": [" & vbCrLf & "    { ""left"": """", ""right"": """" }," & vbCrLf & "    { ""left"": """", ""right"": """" }" & vbCrLf & "  ] }]" & vbCrLf & "}"
            Case AiImportKind.FillBlank : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""fill_blank""," & vbCrLf & "  ""questions"": [{ ""text"": ""The capital of the first Saudi state was _____."", ""correctAnswer"": ""Diriyah"" }]" & vbCrLf & "}"
            Case AiImportKind.Essay : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""essay""," & vbCrLf & "  ""questions"": [{ ""text"": ""Explain the causes of the event."", ""modelAnswer"": """", ""maxScore"": 10 }]" & vbCrLf & "}"
            Case AiImportKind.WordBank : Return "{" & vbCrLf & "  ""schemaVersion"": 1," & vbCrLf & "  ""dataType"": ""word_bank""," & vbCrLf & "  ""questions"": [{ ""text"": ""The capital of France is _____."", ""words"": [""Paris"", ""Rome"", ""London""], ""correctAnswer"": ""Paris"" }]" & vbCrLf & "}"
            Case Else : Throw New InvalidOperationException("Unknown question type")
        End Select
    End Function

    ''' <summary>
    ''' Assembles the instruction block between the two marker lines. The text depends on _kind and,
    ''' for question kinds, on optImages.Checked, which is why the prompt is rebuilt after either
    ''' one changes. Student mode ignores the image option, because the form always forces images on
    ''' for it. The block ends with ContractEnd and no trailing newline.
    ''' </summary>
    Private Function GenerateContract() As String
        Dim sb As New StringBuilder()
        sb.AppendLine(ContractStart)
        sb.AppendLine(AiWizardLocalization.T("Return valid UTF-8 JSON ONLY. No Markdown, no code fences, and no text outside JSON."))
        sb.AppendLine(AiWizardLocalization.T("Use schemaVersion exactly 1 and the exact key names shown below."))
        sb.AppendLine(AiWizardLocalization.T("Return as many items as requested. Do not invent missing information."))
        If _kind = AiImportKind.Students Then
            sb.AppendLine(AiWizardLocalization.T("STUDENT NAMES MODE: ATTACHED IMAGES ARE REQUIRED."))
            sb.AppendLine(AiWizardLocalization.T("Read only student NAMES visible in the attached images, across all pages."))
            sb.AppendLine(AiWizardLocalization.T("Copy names exactly as written, preserving Arabic and other characters and the source order."))
            sb.AppendLine(AiWizardLocalization.T("Never guess, translate, normalize, correct unusual names, or manufacture a student."))
            sb.AppendLine(AiWizardLocalization.T("Do not include identity numbers, school names, grades, phone numbers or any other personal information."))
            sb.AppendLine(AiWizardLocalization.T("If no images were attached or names cannot be read, return students: [] instead of inventing names."))
        ElseIf _kind = AiImportKind.TrueFalse Then
            ' The image option changes only the source wording; the format rules below are the
            ' same either way.
            If optImages.Checked Then
                sb.AppendLine(AiWizardLocalization.T("TRUE/FALSE MODE WITH IMAGES: Use the attached textbook photos as your factual source."))
                sb.AppendLine(AiWizardLocalization.T("Do not invent unsupported textbook facts; omit any question you cannot verify."))
            Else
                sb.AppendLine(AiWizardLocalization.T("TRUE/FALSE MODE WITHOUT IMAGES: Generate questions from the user's requested topic."))
                sb.AppendLine(AiWizardLocalization.T("Do not claim verified alignment with a particular official textbook unless it has been supplied or verified."))
            End If
            sb.AppendLine(AiWizardLocalization.T("Every question must be a single declarative statement, not a question ending with '?'."))
            sb.AppendLine(AiWizardLocalization.T("'correctAnswer' MUST be a JSON boolean true or false (NOT strings, 1/0, or Arabic words)."))
            sb.AppendLine(AiWizardLocalization.T("Check each answer for factual accuracy. Avoid ambiguous or misleading statements."))
        Else
            If optImages.Checked Then
                sb.AppendLine(AiWizardLocalization.T("Use attached images/textbook pages as the source. Do not invent unsupported facts."))
            Else
                sb.AppendLine(AiWizardLocalization.T("Generate questions for the user-supplied subject/topic without claiming a verified textbook source."))
            End If
            sb.AppendLine(AiWizardLocalization.T("All question text and all answer options MUST have correct, checked answers. Teacher approval is required."))
            ' Each kind adds one line describing the rules that StructuredValid later enforces,
            ' for example 2–8 options for multiple choice and 2–30 words for a word bank.
            Select Case _kind
                Case AiImportKind.MultipleChoice
                    sb.AppendLine(AiWizardLocalization.T("Each question has options [{code,text}] (2-8 distinct options) and one correctAnswer equal to an option code."))
                Case AiImportKind.Matching
                    sb.AppendLine(AiWizardLocalization.T("Each question has at least two pairs [{left,right}]. Each left/right pair defines the correct connection. Never omit the mapping."))
                Case AiImportKind.FillBlank
                    sb.AppendLine(AiWizardLocalization.T("Each question is ONE paragraph with ONE missing word. Use _____ in text and provide correctAnswer as a single word. Do NOT generate separate options per paragraph. The teacher builds the shared word pool from selected paragraphs; JSON never creates final questions."))
                Case AiImportKind.Essay
                    sb.AppendLine(AiWizardLocalization.T("Each essay item has text, optional modelAnswer (empty string permitted), and maxScore as a positive INTEGER. Never use half or quarter marks. The teacher evaluates the answer manually; JSON imports reusable items only."))
                Case AiImportKind.WordBank
                    sb.AppendLine(AiWizardLocalization.T("Each question has words (2-30 distinct words) and correctAnswer which MUST exactly match one listed word."))
            End Select
        End If
        ' The template for the same _kind follows, so the example and the rules above always
        ' describe one data type.
        sb.AppendLine(AiWizardLocalization.T("REQUIRED JSON STRUCTURE (replace the example values with real content):"))
        sb.AppendLine(BlankTemplate())
        sb.Append(ContractEnd)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the teacher's part of the prompt: everything before ContractStart, with trailing
    ''' whitespace removed. For example, "List 5 facts" followed by two newlines and the marker
    ''' yields "List 5 facts". If the marker was deleted or edited, the whole box counts as the
    ''' request, including any leftover instruction text.
    ''' </summary>
    Private Function UserRequestOnly() As String
        Dim text As String = txtPrompt.Text
        Dim index As Integer = text.IndexOf(ContractStart, StringComparison.Ordinal)
        Return If(index < 0, text.TrimEnd(), text.Substring(0, index).TrimEnd())
    End Function

    ''' <summary>
    ''' Rebuilds the prompt from the kept request plus a freshly generated contract, which discards
    ''' any edits made inside the old block. The caret is placed at the end of the request so typing
    ''' continues there; Math.Min keeps that position within the text.
    ''' </summary>
    Private Sub RefreshPrompt()
        Dim request As String = UserRequestOnly()
        txtPrompt.Text = request & Environment.NewLine & Environment.NewLine & GenerateContract()
        txtPrompt.SelectionStart = Math.Min(request.Length, txtPrompt.TextLength)
        txtPrompt.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Switches the data type. The review rows belong to the old type, so the list is cleared, and
    ''' if it had rows the user must confirm first. Declining puts the combo back to the current
    ''' kind, with _syncing raised so this handler does not run again. An event raised while
    ''' syncing, or choosing the same kind, does nothing.
    ''' </summary>
    Private Sub TypeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _syncing OrElse cboType.SelectedIndex < 0 Then Return
        Dim selected As AiImportKind = CType(cboType.SelectedIndex, AiImportKind)
        If selected = _kind Then Return
        If lstPreview.Items.Count > 0 AndAlso AiWizardLocalization.Show("Changing the data type will clear the current review list. Continue?", "Confirm change", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            _syncing = True : cboType.SelectedIndex = CType(_kind, Integer) : _syncing = False : Return
        End If
        ' oldKind is kept so the request can be compared with the old kind's default below.
        Dim oldKind As AiImportKind = _kind : _kind = selected : lstPreview.Items.Clear() : _hasData = False
        Dim request As String = UserRequestOnly()
        ' Student mode forces images on, and every other kind starts text-only. The syncing flag
        ' stops ImageSourceChanged from rebuilding the prompt midway, since the full prompt is set
        ' a few lines later.
        _syncing = True
        If _kind = AiImportKind.Students Then
            optImages.Checked = True
        Else
            optNoImages.Checked = True
        End If
        _syncing = False
        ' The teacher's own request survives the switch. Only a blank request, or one still equal
        ' to the old kind's default, is replaced by the new kind's default. Example: leaving the
        ' students default untouched and choosing True / False swaps in the true/false default.
        txtPrompt.Text = If(String.IsNullOrWhiteSpace(request) OrElse String.Equals(request, DefaultUserRequest(oldKind), StringComparison.Ordinal), DefaultUserRequest(_kind), request) & Environment.NewLine & Environment.NewLine & GenerateContract()
        AdjustForKind() : SetStatus("Selected " & cboType.Text & ". The JSON format was updated automatically.")
    End Sub

    ''' <summary>
    ''' Runs on CheckedChanged of both radio buttons. In student mode, choosing text-only is undone,
    ''' because names must come from images. In every case the contract is regenerated so its image
    ''' wording matches the option.
    ''' </summary>
    Private Sub ImageSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _syncing Then Return
        If _kind = AiImportKind.Students AndAlso Not optImages.Checked Then _syncing = True : optImages.Checked = True : optNoImages.Checked = False : _syncing = False
        RefreshPrompt()
    End Sub

    ''' <summary>
    ''' Brings the side panel and the review columns in line with _kind. The text-only option is
    ''' disabled, and the batch fields are shown, only for students. The preview is rebuilt with a #
    ''' column, one or two content columns and a trailing Status column. ValidateRows and
    ''' ReviewedCount read the status as the last sub-item, so Status must stay the last column.
    ''' </summary>
    Private Sub AdjustForKind()
        optNoImages.Enabled = _kind <> AiImportKind.Students
        For Each ctrl As Control In New Control() {lblStudentGroup, lblSchool, txtSchool, lblGrade, txtGrade, lblSection, txtSection}
            ctrl.Visible = (_kind = AiImportKind.Students)
        Next
        If _kind = AiImportKind.Students Then
            optImages.Checked = True : lblSourceHelp.Text = "Student names MUST come from images provided to the AI tool. No guessing or identity numbers."
        Else
            lblSourceHelp.Text = If(_kind = AiImportKind.TrueFalse, "True/False questions may use textbook images OR a text-only request. Teacher review is required.", "Questions may use textbook images OR a text-only request. Review all answers before import.")
        End If
        lstPreview.Columns.Clear() : lstPreview.Columns.Add("#", 44, HorizontalAlignment.Center)
        If _kind = AiImportKind.Students Then
            lstPreview.Columns.Add("Student Name", 430)
        ElseIf _kind = AiImportKind.TrueFalse Then
            lstPreview.Columns.Add("Statement", 435) : lstPreview.Columns.Add("Answer", 93)
        Else
            lstPreview.Columns.Add("Question / statement", 395) : lstPreview.Columns.Add("Answer / options", 280)
        End If
        lstPreview.Columns.Add("Status", 140) : AiWizardLocalization.Apply(Me) : UpdateActionState()
    End Sub

    ''' <summary>
    ''' Writes the request plus a freshly generated contract rather than the box's current text, so
    ''' the file always carries the block for the selected type. An empty request is refused before
    ''' the dialog opens. The file is UTF-8 without a byte-order mark, and write errors become an
    ''' error box and a status line.
    ''' </summary>
    Private Sub SavePrompt(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrWhiteSpace(UserRequestOnly()) Then AiWizardLocalization.Show("Write a request before saving it.", "Empty prompt", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' The default name is student_names_prompt.txt for students; other kinds use their
        ' dataType name, for example multiple_choice_prompt.txt.
        Using dialog As New SaveFileDialog() With {.Title = AiWizardLocalization.T("Save AI prompt"), .Filter = AiWizardLocalization.T("Text files (*.txt)|*.txt"), .FileName = If(_kind = AiImportKind.Students, "student_names_prompt.txt", DataTypeName(_kind) & "_prompt.txt")}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                IO.File.WriteAllText(dialog.FileName, UserRequestOnly() & Environment.NewLine & Environment.NewLine & GenerateContract(), New UTF8Encoding(False))
                SetStatus("AI prompt saved as UTF-8 text.")
            Catch ex As Exception
                ShowError("Unable to save prompt", ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Loads a saved prompt but keeps only the request: everything from ContractStart onward is
    ''' dropped, and a new contract for the currently selected type is appended. A prompt saved
    ''' under one type can therefore be reused under another. Files over 1,000,000 bytes, and files
    ''' whose request is blank, are rejected with an error box and the prompt is left unchanged.
    ''' </summary>
    Private Sub OpenPrompt(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Title = AiWizardLocalization.T("Open saved AI prompt"), .Filter = AiWizardLocalization.T("Text files (*.txt)|*.txt"), .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                If New IO.FileInfo(dialog.FileName).Length > 1000000L Then Throw New IO.InvalidDataException("Prompt file exceeds 1 MB.")
                Dim textValue As String = IO.File.ReadAllText(dialog.FileName, Encoding.UTF8)
                Dim contractPosition As Integer = textValue.IndexOf(ContractStart, StringComparison.Ordinal)
                Dim requestOnly As String = If(contractPosition >= 0, textValue.Substring(0, contractPosition).Trim(), textValue.Trim())
                If requestOnly.Length = 0 Then Throw New IO.InvalidDataException("The saved request is empty.")
                txtPrompt.Text = requestOnly & Environment.NewLine & Environment.NewLine & GenerateContract()
                SetStatus("Saved request loaded. JSON format was regenerated for the currently selected type.")
            Catch ex As Exception
                ShowError("Unable to open prompt", ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Saves only the blank JSON example for the current type, as UTF-8 without a byte-order mark,
    ''' named after the dataType, for example essay_template.json.
    ''' </summary>
    Private Sub DownloadTemplate(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New SaveFileDialog() With {.Title = AiWizardLocalization.T("Save blank JSON template"), .Filter = AiWizardLocalization.T("JSON Files (*.json)|*.json"), .FileName = DataTypeName(_kind) & "_template.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                IO.File.WriteAllText(dialog.FileName, BlankTemplate(), New UTF8Encoding(False)) : SetStatus("Blank JSON template saved. Attach it together with the prompt and source images (if required).")
            Catch ex As Exception
                ShowError("Cannot save the blank template", ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Copies the request with a regenerated contract, as SavePrompt does, so edits made inside the
    ''' block in the text box are not copied. Clipboard exceptions are caught and reported.
    ''' </summary>
    Private Sub CopyPrompt(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrWhiteSpace(UserRequestOnly()) Then AiWizardLocalization.Show("Enter your request at the beginning of the prompt.", "Request needed", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        Try
            Clipboard.SetText(UserRequestOnly() & Environment.NewLine & Environment.NewLine & GenerateContract()) : SetStatus("Full prompt copied. Paste it into the AI service; attach images for Student Names.")
        Catch ex As Exception
            ShowError("Unable to copy prompt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the clipboard text and hands it to LoadJsonText; content that is not text gives an
    ''' information box. This catch reports exceptions from clipboard access and any that escape
    ''' LoadJsonText.
    ''' </summary>
    Private Sub PasteJson(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not Clipboard.ContainsText() Then AiWizardLocalization.Show("The clipboard does not contain text.", "Paste AI JSON", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
            LoadJsonText(Clipboard.GetText())
        Catch ex As Exception
            ShowError("Cannot read clipboard", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the file length against MaxJsonBytes before reading, so an oversized file is never
    ''' read into memory. The text is read as UTF-8 and passed to LoadJsonText.
    ''' </summary>
    Private Sub OpenJson(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New OpenFileDialog() With {.Title = AiWizardLocalization.T("Open AI-generated JSON"), .Filter = AiWizardLocalization.T("JSON Files (*.json)|*.json|Text Files (*.txt)|*.txt"), .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim size As New IO.FileInfo(dialog.FileName) : If size.Length > MaxJsonBytes Then Throw New IO.InvalidDataException("JSON file exceeds the 10 MB safety limit.")
                LoadJsonText(IO.File.ReadAllText(dialog.FileName, Encoding.UTF8))
            Catch ex As Exception
                ShowError("Unable to open JSON", ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Strips surrounding whitespace and a leading byte-order mark. If the text then begins with a
    ''' Markdown fence, it returns what lies between the end of the opening fence line and the last
    ''' fence. Example: "```json", a newline, "{...}", a newline and "```" yields "{...}", because
    ''' the language tag goes with the first line. Text with an opening fence but no newline, or no
    ''' later closing fence, is returned unchanged and then fails to parse.
    ''' </summary>
    Private Shared Function UnwrapCodeFence(ByVal s As String) As String
        Dim value As String = s.Trim().TrimStart(ChrW(&HFEFF)), firstNewLine As Integer, lastFence As Integer
        If Not value.StartsWith("```", StringComparison.Ordinal) Then Return value
        firstNewLine = value.IndexOf(vbLf, StringComparison.Ordinal) : If firstNewLine < 0 Then Return value
        lastFence = value.LastIndexOf("```", StringComparison.Ordinal) : If lastFence <= firstNewLine Then Return value
        Return value.Substring(firstNewLine + 1, lastFence - firstNewLine - 1).Trim()
    End Function

    ''' <summary>
    ''' Reads an optional string property. A missing key gives an empty string, while a key holding
    ''' any other JSON kind, null included, throws InvalidDataException, which aborts the whole
    ''' load. Appending an empty string turns a Nothing result into an empty string.
    ''' </summary>
    Private Shared Function JsonString(ByVal record As JsonElement, ByVal key As String) As String
        Dim element As JsonElement
        If Not record.TryGetProperty(key, element) Then Return String.Empty
        If element.ValueKind <> JsonValueKind.String Then Throw New IO.InvalidDataException("'" & key & "' must be a string.")
        Return element.GetString() & ""
    End Function

    ''' <summary>
    ''' Reads an optional array of strings, returning an empty list when the key is missing. More
    ''' than 50 entries throws at parse time, while StructuredValid caps word lists at 30, so 31 to
    ''' 50 words load but show as Invalid field.
    ''' </summary>
    Private Shared Function JsonStrings(ByVal record As JsonElement, ByVal key As String) As List(Of String)
        Dim result As List(Of String)
        Dim element As JsonElement
        result = New List(Of String)()
        If Not record.TryGetProperty(key, element) Then Return result
        If element.ValueKind <> JsonValueKind.Array Then Throw New IO.InvalidDataException("'" & key & "' must be an array.")
        If element.GetArrayLength() > 50 Then Throw New IO.InvalidDataException("Too many entries in '" & key & "'.")
        For Each item As JsonElement In element.EnumerateArray()
            If item.ValueKind <> JsonValueKind.String Then Throw New IO.InvalidDataException("'" & key & "' must contain strings only.")
            result.Add(item.GetString() & "")
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns one question object into an AiStructuredQuestionRow for the given kind; LoadJsonText
    ''' and the record editor both use it. Missing text, answers, options, pairs or words become
    ''' empty values, but Essay throws unless maxScore is a whole number. Content rules are left to
    ''' StructuredValid, so incomplete rows still appear in the review list as invalid. Students and
    ''' TrueFalse are not structured kinds and throw here.
    ''' </summary>
    Friend Shared Function ParseStructuredQuestion(ByVal record As JsonElement, ByVal kind As AiImportKind) As AiStructuredQuestionRow
        Dim row As AiStructuredQuestionRow
        If record.ValueKind <> JsonValueKind.Object Then Throw New IO.InvalidDataException("A question must be a JSON object.")
        row = New AiStructuredQuestionRow() With {.QuestionText = JsonString(record, "text")}
        Select Case kind
            Case AiImportKind.MultipleChoice
                Dim options As JsonElement
                If record.TryGetProperty("options", options) Then
                    ' Arrays longer than 30 are refused here. StructuredValid later allows only 2
                    ' to 8 options, so 9 to 30 options load as invalid rows.
                    If options.ValueKind <> JsonValueKind.Array OrElse options.GetArrayLength() > 30 Then Throw New IO.InvalidDataException("'options' must be an array of no more than 30 options.")
                    For Each optionElement As JsonElement In options.EnumerateArray()
                        If optionElement.ValueKind <> JsonValueKind.Object Then Throw New IO.InvalidDataException("Each option must be an object.")
                        row.Options.Add(New AiChoiceOption() With {.Code = JsonString(optionElement, "code"), .Text = JsonString(optionElement, "text")})
                    Next
                End If
                row.CorrectAnswer = JsonString(record, "correctAnswer")
            Case AiImportKind.Matching
                Dim pairs As JsonElement
                If record.TryGetProperty("pairs", pairs) Then
                    If pairs.ValueKind <> JsonValueKind.Array OrElse pairs.GetArrayLength() > 30 Then Throw New IO.InvalidDataException("'pairs' must be an array of no more than 30 pairs.")
                    For Each pair As JsonElement In pairs.EnumerateArray()
                        If pair.ValueKind <> JsonValueKind.Object Then Throw New IO.InvalidDataException("Each pair must be an object.")
                        row.Pairs.Add(New AiMatchingPair() With {.Left = JsonString(pair, "left"), .Right = JsonString(pair, "right")})
                    Next
                End If
            Case AiImportKind.FillBlank
                row.CorrectAnswer = JsonString(record, "correctAnswer")
            Case AiImportKind.Essay
                Dim maxValue As JsonElement
                Dim parsedMaxValue As Integer
                row.ModelAnswer = JsonString(record, "modelAnswer")
                ' maxScore must exist and pass TryGetInt32: 10 passes, while 7.5, the string "10"
                ' or a missing key throws. The range of 1 to 1000 is checked later by
                ' StructuredValid.
                If Not record.TryGetProperty("maxScore", maxValue) OrElse maxValue.ValueKind <> JsonValueKind.Number OrElse Not maxValue.TryGetInt32(parsedMaxValue) Then Throw New IO.InvalidDataException("maxScore must be a whole number.")
                row.MaxScore = parsedMaxValue
            Case AiImportKind.WordBank
                row.Words = JsonStrings(record, "words") : row.CorrectAnswer = JsonString(record, "correctAnswer")
            Case Else
                Throw New InvalidOperationException("Unsupported structured question type.")
        End Select
        Return row
    End Function

    ''' <summary>
    ''' Builds the JSON shape of one structured row, using the same keys ParseStructuredQuestion
    ''' reads, so its output parses back into an equivalent row. It feeds the record editor and the
    ''' reviewed JSON file, and, serialized compactly, the duplicate key in ValidateRows. The
    ''' anonymous types use lower-case property names to give lower-case keys.
    ''' </summary>
    Private Shared Function QuestionToJson(ByVal q As AiStructuredQuestionRow, ByVal kind As AiImportKind) As Dictionary(Of String, Object)
        Dim value As New Dictionary(Of String, Object)(StringComparer.Ordinal) From {{"text", q.QuestionText}}
        Select Case kind
            Case AiImportKind.MultipleChoice
                value.Add("options", q.Options.Select(Function(o) New With {.code = o.Code, .text = o.Text}).ToArray())
                value.Add("correctAnswer", q.CorrectAnswer)
            Case AiImportKind.Matching
                value.Add("pairs", q.Pairs.Select(Function(pair) New With {.left = pair.Left, .right = pair.Right}).ToArray())
            Case AiImportKind.FillBlank
                value.Add("correctAnswer", q.CorrectAnswer)
            Case AiImportKind.Essay
                value.Add("modelAnswer", q.ModelAnswer) : value.Add("maxScore", q.MaxScore)
            Case AiImportKind.WordBank
                value.Add("words", q.Words.ToArray()) : value.Add("correctAnswer", q.CorrectAnswer)
            Case Else : Throw New InvalidOperationException("Unsupported structured question type.")
        End Select
        Return value
    End Function

    ''' <summary>
    ''' Text for the Answer / options column. Example for multiple choice with answer B and options
    ''' A Paris and B Rome: "B  |  A: Paris; B: Rome". For an essay it shows the maximum score and
    ''' either the model answer or a placeholder when the model answer is blank.
    ''' </summary>
    Private Shared Function StructuredSummary(ByVal q As AiStructuredQuestionRow, ByVal kind As AiImportKind) As String
        Select Case kind
            Case AiImportKind.MultipleChoice : Return q.CorrectAnswer & "  |  " & String.Join("; ", q.Options.Select(Function(o) o.Code & ": " & o.Text))
            Case AiImportKind.Matching : Return String.Join("; ", q.Pairs.Select(Function(pair) pair.Left & " → " & pair.Right))
            Case AiImportKind.FillBlank : Return q.CorrectAnswer
            Case AiImportKind.Essay : Return "Max " & q.MaxScore.ToString() & " | Model answer: " & If(String.IsNullOrWhiteSpace(q.ModelAnswer), "Optional / blank", q.ModelAnswer)
            Case AiImportKind.WordBank : Return q.CorrectAnswer & "  |  " & String.Join("; ", q.Words)
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a structured row is Ready. Every kind needs question text of 1 to 4000
    ''' characters after trimming. Codes, words and left/right sides are compared after trimming and
    ''' ignoring case. So "A" and " a " count as the same code and make a multiple-choice row
    ''' invalid, and the correct answer matches a code or word in the same way.
    ''' </summary>
    Private Shared Function StructuredValid(ByVal q As AiStructuredQuestionRow, ByVal kind As AiImportKind) As Boolean
        Dim questionText As String = If(q.QuestionText, String.Empty).Trim()
        If questionText.Length = 0 OrElse questionText.Length > 4000 Then Return False
        Select Case kind
            Case AiImportKind.MultipleChoice
                If q.Options.Count < 2 OrElse q.Options.Count > 8 Then Return False
                If q.Options.Any(Function(o) String.IsNullOrWhiteSpace(o.Code) OrElse o.Code.Length > 20 OrElse String.IsNullOrWhiteSpace(o.Text) OrElse o.Text.Length > 2000) Then Return False
                If q.Options.Select(Function(o) o.Code.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count() <> q.Options.Count Then Return False
                ' Rows from ParseStructuredQuestion always have a CorrectAnswer here, because
                ' JsonString returns an empty string for a missing key. An empty answer then
                ' matches no code and the row is invalid.
                Return q.Options.Any(Function(o) String.Equals(o.Code.Trim(), q.CorrectAnswer.Trim(), StringComparison.OrdinalIgnoreCase))
            Case AiImportKind.Matching
                ' Matching needs 2 to 30 pairs, both sides non-blank and at most 1000 characters,
                ' and no left or right value repeated, so that each left item maps to exactly one
                ' right item.
                If q.Pairs.Count < 2 OrElse q.Pairs.Count > 30 Then Return False
                If q.Pairs.Any(Function(pair) String.IsNullOrWhiteSpace(pair.Left) OrElse String.IsNullOrWhiteSpace(pair.Right) OrElse pair.Left.Length > 1000 OrElse pair.Right.Length > 1000) Then Return False
                Return q.Pairs.Select(Function(pair) pair.Left.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count() = q.Pairs.Count AndAlso
                    q.Pairs.Select(Function(pair) pair.Right.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count() = q.Pairs.Count
            Case AiImportKind.FillBlank
                ' Fill in the blank needs only a non-blank answer of up to 1000 characters; the
                ' blank marker in the text is not checked.
                Return Not String.IsNullOrWhiteSpace(q.CorrectAnswer) AndAlso q.CorrectAnswer.Trim().Length <= 1000
            Case AiImportKind.Essay
                ' An essay needs a maxScore from 1 to 1000 and a model answer of up to 8000
                ' characters; a blank model answer is allowed.
                Return q.MaxScore > 0 AndAlso q.MaxScore <= 1000 AndAlso (If(q.ModelAnswer, String.Empty).Length <= 8000)
            Case AiImportKind.WordBank
                ' A word bank needs 2 to 30 distinct, non-blank words of at most 1000 characters
                ' each, with correctAnswer equal to one of them.
                If q.Words.Count < 2 OrElse q.Words.Count > 30 Then Return False
                If q.Words.Any(Function(w) String.IsNullOrWhiteSpace(w) OrElse w.Length > 1000) Then Return False
                If q.Words.Select(Function(w) w.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).Count() <> q.Words.Count Then Return False
                Return q.Words.Any(Function(w) String.Equals(w.Trim(), q.CorrectAnswer.Trim(), StringComparison.OrdinalIgnoreCase))
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' Opens a modal JSON editor for one structured row, showing the row as indented JSON. Save
    ''' parses the text with default options, which forbid comments and trailing commas, then
    ''' rebuilds the row through ParseStructuredQuestion and accepts it only if StructuredValid
    ''' passes. Otherwise a warning is shown and the editor stays open. The item's Tag is replaced
    ''' only on OK, so cancelling leaves the original untouched. The caller reruns ValidateRows to
    ''' refresh the row's cells.
    ''' </summary>
    Private Sub EditStructuredRecord(ByVal item As ListViewItem)
        Dim original As AiStructuredQuestionRow = CType(item.Tag, AiStructuredQuestionRow)
        Using editor As New Form() With {.Text = "Edit " & cboType.Text & " - JSON record", .StartPosition = FormStartPosition.CenterParent, .Size = New Size(840, 630), .MinimumSize = New Size(620, 460), .Font = New Font("Segoe UI", 10)}
            Dim help As New Label() With {.Text = "Edit the complete question below. Preserve the JSON property names and answer mapping.", .Dock = DockStyle.Top, .Height = 45, .Padding = New Padding(12, 10, 8, 0)}
            Dim input As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Both, .AcceptsReturn = True, .AcceptsTab = True, .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Font("Consolas", 10)}
            input.Text = JsonSerializer.Serialize(QuestionToJson(original, _kind), JsonOpts())
            Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 56, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button() With {.Text = "Cancel", .Width = 105, .Height = 35, .DialogResult = DialogResult.Cancel}
            Dim save As New Button() With {.Text = "Save Changes", .Width = 145, .Height = 35}
            ' The fill text box is added before the top and bottom bars, so the bars are docked
            ' first and the box takes the space between them.
            buttons.Controls.AddRange(New Control() {cancel, save}) : editor.Controls.Add(input) : editor.Controls.Add(help) : editor.Controls.Add(buttons)
            editor.CancelButton = cancel : Dim savedRow As AiStructuredQuestionRow = Nothing
            AddHandler save.Click, Sub(sender2, e2)
                                       Try
                                           Using doc As JsonDocument = JsonDocument.Parse(input.Text, New JsonDocumentOptions())
                                               savedRow = ParseStructuredQuestion(doc.RootElement, _kind)
                                           End Using
                                           If Not StructuredValid(savedRow, _kind) Then Throw New IO.InvalidDataException("The question is incomplete or its answer mapping is invalid. Verify the template and all correct answers.")
                                           ' DialogResult is set only after validation succeeds.
                                           ' The Save button has no DialogResult of its own, so a
                                           ' failed save cannot close the form.
                                           editor.DialogResult = DialogResult.OK : editor.Close()
                                       Catch ex As Exception
                                           AiWizardLocalization.Show(editor, ex.Message, "Invalid question", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                       End Try
                                   End Sub
            AiWizardLocalization.Apply(editor)
            ' savedRow is set by the save handler before it closes the editor with OK.
            If editor.ShowDialog(Me) = DialogResult.OK AndAlso savedRow IsNot Nothing Then item.Tag = savedRow
        End Using
    End Sub

    ''' <summary>
    ''' Central loader for pasted and opened text. It checks the size in UTF-8 bytes, removes code
    ''' fences and parses the document strictly. Rows are built into a local list. Any exception,
    ''' from a malformed document to a single bad record, aborts the whole load with an error box
    ''' and leaves the existing review list as it was. Only after a full parse, and after the user
    ''' agrees to replace existing rows, are the new items swapped in and validated.
    ''' </summary>
    Private Sub LoadJsonText(ByVal raw As String)
        If Encoding.UTF8.GetByteCount(raw) > MaxJsonBytes Then ShowError("Too much data", "The JSON text exceeds the 10 MB safety limit.") : Return
        Dim unwrapped As String = UnwrapCodeFence(raw), items As New List(Of ListViewItem)()
        Try
            ' With these strict settings, an answer containing comments or trailing commas fails
            ' the whole load instead of being repaired.
            Using doc As JsonDocument = JsonDocument.Parse(unwrapped, New JsonDocumentOptions() With {.AllowTrailingCommas = False, .CommentHandling = JsonCommentHandling.Disallow})
                Dim root As JsonElement = doc.RootElement, version As JsonElement, kind As JsonElement, expectedKind As String, arrayName As String, records As JsonElement, index As Integer = 0
                If root.ValueKind <> JsonValueKind.Object Then Throw New IO.InvalidDataException("Expected a JSON object at the root.")
                ' schemaVersion must be a JSON number equal to 1. A value such as 1.5 makes
                ' GetInt32 throw, and the catch below reports that in the same way.
                If Not root.TryGetProperty("schemaVersion", version) OrElse version.ValueKind <> JsonValueKind.Number OrElse version.GetInt32() <> 1 Then Throw New IO.InvalidDataException("schemaVersion must be the number 1.")
                If Not root.TryGetProperty("dataType", kind) OrElse kind.ValueKind <> JsonValueKind.String Then Throw New IO.InvalidDataException("The dataType field is missing or invalid.")
                expectedKind = DataTypeName(_kind)
                ' dataType must match the selected type exactly, including case. A students file
                ' loaded while True / False is selected is rejected, not converted.
                If Not String.Equals(kind.GetString(), expectedKind, StringComparison.Ordinal) Then Throw New IO.InvalidDataException("JSON dataType is '" & kind.GetString() & "'. The selected type requires '" & expectedKind & "'.")
                ' Student files keep their rows under "students"; every other type uses
                ' "questions".
                arrayName = If(_kind = AiImportKind.Students, "students", "questions")
                If Not root.TryGetProperty(arrayName, records) OrElse records.ValueKind <> JsonValueKind.Array Then Throw New IO.InvalidDataException("The '" & arrayName & "' array is missing.")
                ' Checked before any record is read, so an oversized array is rejected without
                ' building any rows.
                If records.GetArrayLength() > MaxRows Then Throw New IO.InvalidDataException("Limit exceeded: 5000 records per import.")
                For Each record As JsonElement In records.EnumerateArray()
                    ' index is 1-based and follows the array order; it numbers the rows and
                    ' appears in error messages.
                    index += 1
                    If record.ValueKind <> JsonValueKind.Object Then Throw New IO.InvalidDataException("Item " & index.ToString() & " is not a JSON object.")
                    If _kind = AiImportKind.Students Then
                        Dim nameElement As JsonElement
                        ' Only name is read from a student object; any other property is ignored.
                        If Not record.TryGetProperty("name", nameElement) OrElse nameElement.ValueKind <> JsonValueKind.String Then Throw New IO.InvalidDataException("Student " & index.ToString() & " must contain a string 'name'.")
                        Dim student As New AiStudentRow() With {.Name = nameElement.GetString() & ""}
                        ' New rows start checked, with a Pending status that ValidateRows
                        ' overwrites straight after loading.
                        Dim listItem As New ListViewItem(index.ToString()) With {.Tag = student, .Checked = True}
                        listItem.SubItems.Add(student.Name) : listItem.SubItems.Add("Pending") : items.Add(listItem)
                    ElseIf _kind = AiImportKind.TrueFalse Then
                        Dim textElement As JsonElement
                        Dim answerElement As JsonElement
                        Dim answer As Nullable(Of Boolean) = Nothing
                        If Not record.TryGetProperty("text", textElement) OrElse textElement.ValueKind <> JsonValueKind.String Then Throw New IO.InvalidDataException("Question " & index.ToString() & " must contain a string 'text'.")
                        ' A missing or non-boolean answer, such as the string "true" or the number
                        ' 1, is not an error. The answer stays empty, the row shows INVALID, and
                        ' ValidateRows marks it invalid so the teacher can fix it in the editor.
                        If record.TryGetProperty("correctAnswer", answerElement) AndAlso (answerElement.ValueKind = JsonValueKind.True OrElse answerElement.ValueKind = JsonValueKind.False) Then answer = answerElement.GetBoolean()
                        Dim question As New AiTrueFalseRow() With {.QuestionText = textElement.GetString() & "", .CorrectAnswer = answer}
                        Dim listItem As New ListViewItem(index.ToString()) With {.Tag = question, .Checked = True}
                        listItem.SubItems.Add(question.QuestionText) : listItem.SubItems.Add(If(answer.HasValue, If(answer.Value, AiWizardLocalization.T("True"), AiWizardLocalization.T("False")), AiWizardLocalization.T("INVALID"))) : listItem.SubItems.Add("Pending") : items.Add(listItem)
                    Else
                        ' Structured kinds go through ParseStructuredQuestion, and its exceptions
                        ' abort the load like the checks above.
                        Dim row As AiStructuredQuestionRow = ParseStructuredQuestion(record, _kind)
                        Dim listItem As New ListViewItem(index.ToString()) With {.Tag = row, .Checked = True}
                        listItem.SubItems.Add(row.QuestionText) : listItem.SubItems.Add(StructuredSummary(row, _kind)) : listItem.SubItems.Add("Pending") : items.Add(listItem)
                    End If
                Next
            End Using
        Catch ex As Exception
            ShowError("Invalid JSON - no records were changed", ex.Message) : Return
        End Try
        ' This question is asked only after a successful parse, so declining keeps the old list
        ' and drops the new data.
        If lstPreview.Items.Count > 0 AndAlso AiWizardLocalization.Show("Replace the current review list with the new JSON?", "Replace review", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' BeginUpdate and EndUpdate suppress repainting while up to 5000 items are swapped in and
        ' validated. Finally ensures painting resumes even if validation throws.
        lstPreview.BeginUpdate()
        Try
            lstPreview.Items.Clear() : lstPreview.Items.AddRange(items.ToArray()) : _hasData = True : ValidateRows()
        Finally
            lstPreview.EndUpdate()
        End Try
        SetStatus("JSON loaded into review only. Nothing was written to the database.")
    End Sub

    ''' <summary>
    ''' Recomputes every row's status from its Tag and refreshes its cells, so it must run after any
    ''' load, edit or removal. A row is Ready when its fields pass the kind's checks and no earlier
    ''' Ready row has the same key. Invalid and duplicate rows are coloured red and unchecked, while
    ''' Ready rows keep whatever check state they had. The count label and the button states are
    ''' updated at the end.
    ''' </summary>
    Private Sub ValidateRows()
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal), readyCount As Integer = 0
        For Each item As ListViewItem In lstPreview.Items
            Dim key As String, ready As Boolean, duplicate As Boolean, statusIndex As Integer
            If _kind = AiImportKind.Students Then
                Dim student As AiStudentRow = CType(item.Tag, AiStudentRow)
                ' The student key is the trimmed name, compared ordinally, so "Sam" and "Sam " are
                ' duplicates but "Sam" and "sam" are not. Names must be 1 to 250 characters after
                ' trimming.
                key = student.Name.Trim() : item.SubItems(1).Text = student.Name
                ready = key.Length > 0 AndAlso key.Length <= 250
            ElseIf _kind = AiImportKind.TrueFalse Then
                Dim question As AiTrueFalseRow = CType(item.Tag, AiTrueFalseRow)
                key = question.QuestionText.Trim() : item.SubItems(1).Text = question.QuestionText
                item.SubItems(2).Text = If(question.CorrectAnswer.HasValue, If(question.CorrectAnswer.Value, AiWizardLocalization.T("True"), AiWizardLocalization.T("False")), AiWizardLocalization.T("INVALID"))
                ready = key.Length > 0 AndAlso key.Length <= 4000 AndAlso question.CorrectAnswer.HasValue
            Else
                ' For structured rows the key is the compact JSON of the whole record, so two rows
                ' are duplicates only when the text, the answers and the option order are all
                ' identical.
                Dim row As AiStructuredQuestionRow = CType(item.Tag, AiStructuredQuestionRow) : key = JsonSerializer.Serialize(QuestionToJson(row, _kind), CType(Nothing, JsonSerializerOptions)) : item.SubItems(1).Text = row.QuestionText : item.SubItems(2).Text = StructuredSummary(row, _kind) : ready = StructuredValid(row, _kind)
            End If
            ' Only Ready rows enter the set, so an invalid row never causes a later valid copy to
            ' be flagged, and the first of several identical Ready rows stays Ready. The status is
            ' always taken from the last sub-item, whatever the number of columns.
            duplicate = ready AndAlso Not seen.Add(key) : statusIndex = item.SubItems.Count - 1
            If Not ready Then
                item.SubItems(statusIndex).Text = AiWizardLocalization.T("Invalid field") : item.ForeColor = _cRed : item.Checked = False
            ElseIf duplicate Then
                item.SubItems(statusIndex).Text = AiWizardLocalization.T("Possible duplicate") : item.ForeColor = _cRed : item.Checked = False
            Else
                item.SubItems(statusIndex).Text = AiWizardLocalization.T("Ready") : item.ForeColor = _cInk : readyCount += 1
            End If
        Next
        ' Example: 12 rows, of which 2 are invalid and 1 is a duplicate, show "12 rows / 9 valid".
        lblCount.Text = AiWizardLocalization.T(lstPreview.Items.Count.ToString() & " rows / " & readyCount.ToString() & " valid") : UpdateActionState()
    End Sub

    ''' <summary>
    ''' Collects the rows that are both checked and showing the localized Ready status, together
    ''' with the trimmed batch fields. Student and true/false rows are copied into new objects;
    ''' structured rows are added as they are. The function name serves as the return variable.
    ''' </summary>
    Private Function ReviewedPayload() As AiImportPayload
        ReviewedPayload = New AiImportPayload() With {.Kind = _kind, .SchoolName = txtSchool.Text.Trim(), .GradeName = txtGrade.Text.Trim(), .ClassSection = txtSection.Text.Trim()}
        For Each item As ListViewItem In lstPreview.Items
            ' Because selection is tied to the displayed status, ValidateRows must have run since
            ' the last change for this to pick the right rows.
            If item.Checked AndAlso item.SubItems(item.SubItems.Count - 1).Text = AiWizardLocalization.T("Ready") Then
                If _kind = AiImportKind.Students Then
                    Dim student As AiStudentRow = CType(item.Tag, AiStudentRow) : ReviewedPayload.Students.Add(New AiStudentRow() With {.Name = student.Name})
                ElseIf _kind = AiImportKind.TrueFalse Then
                    Dim question As AiTrueFalseRow = CType(item.Tag, AiTrueFalseRow) : ReviewedPayload.TrueFalseQuestions.Add(New AiTrueFalseRow() With {.QuestionText = question.QuestionText, .CorrectAnswer = question.CorrectAnswer})
                Else
                    Dim question As AiStructuredQuestionRow = CType(item.Tag, AiStructuredQuestionRow) : ReviewedPayload.StructuredQuestions.Add(question)
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Uses the same filter as ReviewedPayload but only counts, without building a payload. It is
    ''' used to enable buttons and to skip saving when nothing qualifies.
    ''' </summary>
    Private Function ReviewedCount() As Integer
        Return lstPreview.Items.Cast(Of ListViewItem)().Count(Function(item) item.Checked AndAlso item.SubItems(item.SubItems.Count - 1).Text = AiWizardLocalization.T("Ready"))
    End Function

    ''' <summary>
    ''' Edit, Remove and Select Valid need at least one row. Save Reviewed JSON also needs at least
    ''' one checked Ready row. Add to Database additionally needs an importer and a kind listed in
    ''' _databaseKinds, so Essay rows can never be sent this way.
    ''' </summary>
    Private Sub UpdateActionState()
        If btnAddDatabase Is Nothing OrElse btnSaveReviewed Is Nothing Then Return
        Dim hasRows As Boolean = lstPreview IsNot Nothing AndAlso lstPreview.Items.Count > 0
        btnEdit.Enabled = hasRows : btnRemove.Enabled = hasRows : btnSelectAll.Enabled = hasRows : btnSaveReviewed.Enabled = hasRows AndAlso ReviewedCount() > 0
        btnAddDatabase.Enabled = hasRows AndAlso ReviewedCount() > 0 AndAlso _databaseImporter IsNot Nothing AndAlso _databaseKinds.Contains(_kind)
    End Sub

    ''' <summary>
    ''' Checks exactly the Ready rows and unchecks all others, which undoes any manual checks on
    ''' invalid rows.
    ''' </summary>
    Private Sub SelectValidRows(ByVal sender As Object, ByVal e As EventArgs)
        For Each item As ListViewItem In lstPreview.Items
            item.Checked = item.SubItems(item.SubItems.Count - 1).Text = AiWizardLocalization.T("Ready")
        Next
        UpdateActionState()
    End Sub

    ''' <summary>
    ''' Edits the single selected row. Student and true/false rows are changed in place through
    ''' AiEditRecordDialog when it returns OK; structured rows go through the JSON editor.
    ''' ValidateRows runs afterwards either way, so a corrected row can become Ready, but a row
    ''' unchecked earlier stays unchecked.
    ''' </summary>
    Private Sub EditSelected(ByVal sender As Object, ByVal e As EventArgs)
        If lstPreview.SelectedItems.Count <> 1 Then AiWizardLocalization.Show("Select exactly one record to edit.", "Edit record", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        Dim selectedItem As ListViewItem = lstPreview.SelectedItems(0)
        If _kind = AiImportKind.Students Then
            Dim student As AiStudentRow = CType(selectedItem.Tag, AiStudentRow)
            Using editor As AiEditRecordDialog = New AiEditRecordDialog(student.Name, Nothing, True)
                If editor.ShowDialog(Me) = DialogResult.OK Then student.Name = editor.EditedText
            End Using
        ElseIf _kind = AiImportKind.TrueFalse Then
            Dim question As AiTrueFalseRow = CType(selectedItem.Tag, AiTrueFalseRow)
            Using editor As AiEditRecordDialog = New AiEditRecordDialog(question.QuestionText, question.CorrectAnswer, False)
                If editor.ShowDialog(Me) = DialogResult.OK Then question.QuestionText = editor.EditedText : question.CorrectAnswer = editor.EditedAnswer
            End Using
        Else
            EditStructuredRecord(selectedItem)
        End If
        ValidateRows()
    End Sub

    Private Sub RemoveSelected(ByVal sender As Object, ByVal e As EventArgs)
        ' Nothing happens when no row is selected or the user declines.
        If lstPreview.SelectedItems.Count = 0 OrElse AiWizardLocalization.Show("Remove the selected records from the review list?", "Remove records", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' The selected items are copied to an array first, because removing items changes
        ' SelectedItems during the loop.
        Dim selectedItems As ListViewItem() = lstPreview.SelectedItems.Cast(Of ListViewItem)().ToArray()
        For Each selectedItem As ListViewItem In selectedItems
            lstPreview.Items.Remove(selectedItem)
        Next
        ' Renumbers the remaining rows from 1 so the # column stays continuous; removing row 2 of
        ' 4 leaves rows 1, 2 and 3. Validation then reruns, which can turn a row that duplicated a
        ' removed one back to Ready.
        Dim number As Integer = 0
        For Each item As ListViewItem In lstPreview.Items
            number += 1 : item.Text = number.ToString()
        Next
        ValidateRows()
    End Sub

    ''' <summary>
    ''' Saves the checked Ready rows in the wizard's own format, in a file named after the dataType,
    ''' for example true_false_reviewed.json. When no row qualifies, nothing is saved and no message
    ''' is shown.
    ''' </summary>
    Private Sub SaveReviewedJson(ByVal sender As Object, ByVal e As EventArgs)
        Dim payload As AiImportPayload = ReviewedPayload()
        If ReviewedCount() = 0 Then Return
        Using dialog As New SaveFileDialog() With {.Title = AiWizardLocalization.T("Save reviewed JSON"), .Filter = AiWizardLocalization.T("JSON Files (*.json)|*.json"), .FileName = DataTypeName(_kind) & "_reviewed.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                IO.File.WriteAllText(dialog.FileName, ReviewedJson(payload), New UTF8Encoding(False)) : SetStatus("Reviewed JSON saved to file. This does NOT update the database.")
            Catch ex As Exception
                ShowError("Failed to save reviewed JSON", ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The reviewed rows as JSON in the wizard's own format, which OMRQuestionJsonImporter also reads.
    ''' </summary>
    Friend Shared Function ReviewedJson(ByVal payload As AiImportPayload) As String
        ' Each kind is written with schemaVersion 1 and the dataType and array names that
        ' LoadJsonText expects, so a saved reviewed file loads back into the wizard.
        If payload.Kind = AiImportKind.Students Then
            Return JsonSerializer.Serialize(New With {.schemaVersion = 1, .dataType = "students", .students = payload.Students.Select(Function(student) New With {.name = student.Name}).ToArray()}, JsonOpts())
        ElseIf payload.Kind = AiImportKind.TrueFalse Then
            ' CorrectAnswer.Value is read directly. Rows from ReviewedPayload are all Ready, and a
            ' true/false row is Ready only when its answer has a value.
            Return JsonSerializer.Serialize(New With {.schemaVersion = 1, .dataType = "true_false", .questions = payload.TrueFalseQuestions.Select(Function(q) New With {.text = q.QuestionText, .correctAnswer = q.CorrectAnswer.Value}).ToArray()}, JsonOpts())
        End If
        ' Structured kinds reuse QuestionToJson, so their keys match what ParseStructuredQuestion
        ' reads.
        Dim questions = payload.StructuredQuestions.Select(Function(q) QuestionToJson(q, payload.Kind)).ToArray()
        Return JsonSerializer.Serialize(New Dictionary(Of String, Object) From {{"schemaVersion", 1}, {"dataType", DataTypeName(payload.Kind)}, {"questions", questions}}, JsonOpts())
    End Function

    ''' <summary>
    ''' The database importer that the main window connects: student names go to the students
    ''' table with the batch details, and questions go through OMRQuestionJsonImporter into the
    ''' Item Bank of the subject the teacher names.
    ''' </summary>
    Friend Shared Function ImportReviewedPayload(ByVal owner As Form, ByVal payload As AiImportPayload) As Boolean
        ' Students are added one at a time with the batch's grade, section and school, and success
        ' is reported once the loop ends. This method does nothing to undo earlier additions if a
        ' later call throws.
        If payload.Kind = AiImportKind.Students Then
            For Each student In payload.Students
                StudentRepository.AddStudent(Nothing, student.Name, Nothing, payload.GradeName, payload.ClassSection, payload.SchoolName)
            Next
            Return True
        End If
        ' For questions, the teacher types a subject name, pre-filled with the first active
        ' subject. The name is matched case-insensitively against the active subjects. No match,
        ' including a cancelled box that returns an empty string, gives False without importing
        ' anything.
        SubjectRepository.EnsureCommonSubjects()
        Dim subjects = SubjectRepository.GetActiveSubjects()
        Dim subjectName = InputBox(AiWizardLocalization.T("Subject of the imported questions:"), AiWizardLocalization.T("Add to Database"), If(subjects.Count > 0, subjects(0).SubjectName, String.Empty)).Trim()
        Dim subject = subjects.FirstOrDefault(Function(found) String.Equals(found.SubjectName, subjectName, StringComparison.OrdinalIgnoreCase))
        If subject Is Nothing Then Return False
        ' The JSON text built by ReviewedJson is passed on, and a result that is not Nothing
        ' counts as success.
        Return OMRQuestionJsonImporter.ImportFromFile(owner, subject.SubjectUID, 1D, ReviewedJson(payload)) IsNot Nothing
    End Function

    Private Shared Function JsonOpts() As JsonSerializerOptions
        Return New JsonSerializerOptions() With {.WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    End Function

    ''' <summary>
    ''' Runs the import through the connected callback; without one, an information box points to
    ''' saving JSON instead. It counts the payload rows for the current kind, returns quietly when
    ''' none qualify, requires all three batch fields for students, and asks for confirmation. A
    ''' True result clears the review list and reruns ValidateRows to reset the count and the
    ''' buttons. False or an exception keeps the rows so the teacher can retry.
    ''' </summary>
    Private Sub CommitDatabase(ByVal sender As Object, ByVal e As EventArgs)
        If _databaseImporter Is Nothing Then
            AiWizardLocalization.Show("Database integration is not connected. Use 'Save Reviewed JSON' until the real database adapter is added.", "Database not connected", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        Dim payload As AiImportPayload = ReviewedPayload(), count As Integer
        If _kind = AiImportKind.Students Then
            count = payload.Students.Count
        ElseIf _kind = AiImportKind.TrueFalse Then
            count = payload.TrueFalseQuestions.Count
        Else
            count = payload.StructuredQuestions.Count
        End If
        If count = 0 Then Return
        ' The batch fields are typed by the teacher, and all three trimmed values in the payload
        ' must be non-blank.
        If _kind = AiImportKind.Students AndAlso (String.IsNullOrWhiteSpace(payload.SchoolName) OrElse String.IsNullOrWhiteSpace(payload.GradeName) OrElse String.IsNullOrWhiteSpace(payload.ClassSection)) Then
            AiWizardLocalization.Show("Enter School, Grade and Class/Section for this student batch. They are never extracted from the images.", "Batch details required", MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        If AiWizardLocalization.Show("Add " & count.ToString() & " reviewed " & If(_kind = AiImportKind.Students, "student(s)", "question(s)") & " to the database?", "Confirm import", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            If _databaseImporter(payload) Then
                lstPreview.Items.Clear() : _hasData = False : ValidateRows() : SetStatus("Database importer confirmed the records were saved.") : AiWizardLocalization.Show("The database importer reported success.", "Import complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ShowError("Not saved", "The database importer rejected the operation. Check your application's database rules.")
            End If
        Catch ex As Exception
            ShowError("Database operation failed", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every status message passes through localization before display.
    ''' </summary>
    Private Sub SetStatus(ByVal value As String)
        lblStatus.Text = AiWizardLocalization.T(value)
    End Sub

    ''' <summary>
    ''' Shows a localized error box and mirrors it on the status line as "title: detail". The status
    ''' line localizes the combined string as a whole.
    ''' </summary>
    Private Sub ShowError(ByVal title As String, ByVal detail As String)
        AiWizardLocalization.Show(AiWizardLocalization.T(detail), AiWizardLocalization.T(title), MessageBoxButtons.OK, MessageBoxIcon.Error) : SetStatus(title & ": " & detail)
    End Sub
End Class
