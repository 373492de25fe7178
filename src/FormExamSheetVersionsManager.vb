' Windows Forms screen that lists stored exam-sheet versions in a grid and lets the user create a
' version from an active exam plus an active answer-sheet template, or edit, lock and archive an
' existing one. The whole layout is built in code at construction; the Load handler then fills the
' exam and template combo boxes and the grid from the repositories and resets the editor. The form
' has two modes keyed on _selectedVersionID: zero is new-version mode, where the snapshot preview
' follows the chosen template, and a positive ID is edit mode, filled from a grid row with that
' version's stored snapshot. Every successful write reloads the full version list and returns the
' editor to new-version mode. Two flags mute event handlers while code rebinds the grid or fills
' the editor.
Imports System.ComponentModel
Imports System.Globalization

Public Class FormExamSheetVersionsManager
    Inherits Form

    ''' <summary>
    ''' _activeExams and _activeTemplates hold what the repositories last returned; they feed the
    ''' combo boxes, the template lookup for the snapshot preview, and the counts that decide
    ''' whether creating a version is possible at all.
    ''' </summary>
    Private _activeExams As New List(Of ExamRecord)()
    Private _activeTemplates As New List(Of AnswerSheetTemplateRecord)()
    ''' <summary>
    ''' The list bound to the grid and the only list FindVersionByID searches, so it reflects the
    ''' last reload rather than the database at the moment of the call.
    ''' </summary>
    Private _allVersions As New List(Of ExamSheetVersionRecord)()

    ''' <summary>
    ''' Zero means new-version mode; a positive value is the ExamSheetVersionID loaded into the
    ''' editor, and it decides whether Update, Archive and the exam and template pickers are usable.
    ''' </summary>
    Private _selectedVersionID As Integer
    ''' <summary>
    ''' Lock state as stored when the version was loaded, not the checkbox value; while True the
    ''' lock checkbox stays disabled, so a stored lock cannot be cleared from this editor.
    ''' </summary>
    Private _selectedVersionWasLocked As Boolean
    ''' <summary>
    ''' True while the grid is rebound, so SelectionChanged does not push a half-bound row into the
    ''' editor.
    ''' </summary>
    Private _isLoadingData As Boolean
    ''' <summary>
    ''' True while code fills the editor, so the combo SelectedIndexChanged handlers skip their
    ''' work; the callers run ApplyVersionStatusRules and the snapshot refresh themselves once the
    ''' flag is cleared.
    ''' </summary>
    Private _isLoadingEditor As Boolean

    ''' <summary>
    ''' Controls are laid out before WireEvents attaches handlers to them; no data is read here,
    ''' that waits for the Load event.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        BuildUserInterface()
        WireEvents()
    End Sub

    Private Sub BuildUserInterface()
        ' Layout is suspended while dozens of properties and child controls are set, then resumed
        ' once with a full layout pass at the end.
        SuspendLayout()

        Text = "Exam Sheet Version Management"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1180, 800)
        Size = New Size(1400, 900)
        Font = New Font("Segoe UI", 10, FontStyle.Regular, GraphicsUnit.Point)
        BackColor = SystemColors.Control
        KeyPreview = True

        ' Removes any controls already on the form so that TableLayoutPanelMain, added after all
        ' sections are configured, is the single top-level container.
        Controls.Clear()

        ConfigureMainLayout()
        ConfigureHeader()
        ConfigureVersionEditor()
        ConfigureSnapshotPreview()
        ConfigureCommandButtons()
        ConfigureVersionGrid()
        ConfigureFooter()
        Controls.Add(TableLayoutPanelMain)

        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' One column and six rows: header 82, editor 176, snapshot 190, commands 62, grid taking the
    ''' rest, footer 44. The fixed rows total 554 px plus 24 px of padding, so the grid gets
    ''' whatever client height remains beyond about 578 px.
    ''' </summary>
    Private Sub ConfigureMainLayout()
        TableLayoutPanelMain.Name = "TableLayoutPanelMain"
        TableLayoutPanelMain.Dock = DockStyle.Fill
        TableLayoutPanelMain.Padding = New Padding(12)
        TableLayoutPanelMain.ColumnCount = 1
        TableLayoutPanelMain.RowCount = 6
        TableLayoutPanelMain.BackColor = SystemColors.Control
        TableLayoutPanelMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 82))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 176))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 190))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 62))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
    End Sub

    Private Sub ConfigureHeader()
        PanelHeader.Name = "PanelHeader"
        PanelHeader.Dock = DockStyle.Fill
        PanelHeader.Margin = New Padding(0, 0, 0, 10)
        PanelHeader.Padding = New Padding(18, 8, 18, 8)
        PanelHeader.BackColor = Color.FromArgb(45, 62, 80)

        LabelWindowTitle.Name = "LabelWindowTitle"
        LabelWindowTitle.AutoSize = True
        LabelWindowTitle.Location = New Point(18, 8)
        LabelWindowTitle.Font = New Font(Font.FontFamily, 17, FontStyle.Bold)
        LabelWindowTitle.ForeColor = Color.White
        LabelWindowTitle.Text = "Exam Sheet Version Management"

        LabelWindowDescription.Name = "LabelWindowDescription"
        LabelWindowDescription.AutoSize = True
        LabelWindowDescription.Location = New Point(21, 43)
        LabelWindowDescription.Font = New Font(Font.FontFamily, 9.5, FontStyle.Regular)
        LabelWindowDescription.ForeColor = Color.WhiteSmoke
        LabelWindowDescription.Text = "Create, update, lock, and archive answer-sheet versions assigned to exams."

        PanelHeader.Controls.Add(LabelWindowDescription)
        PanelHeader.Controls.Add(LabelWindowTitle)
        TableLayoutPanelMain.Controls.Add(PanelHeader, 0, 0)
    End Sub

    Private Sub ConfigureVersionEditor()
        PanelEditorHost.Name = "PanelEditorHost"
        PanelEditorHost.Dock = DockStyle.Fill
        PanelEditorHost.Margin = New Padding(0, 0, 0, 10)
        PanelEditorHost.Padding = New Padding(12)
        PanelEditorHost.BorderStyle = BorderStyle.FixedSingle
        PanelEditorHost.BackColor = SystemColors.Window

        TableLayoutPanelEditor.Name = "TableLayoutPanelEditor"
        TableLayoutPanelEditor.Dock = DockStyle.Fill
        ' Four columns form two label/input pairs: 170 px caption columns and two input columns
        ' that split the remaining width half and half.
        TableLayoutPanelEditor.ColumnCount = 4
        TableLayoutPanelEditor.RowCount = 3
        TableLayoutPanelEditor.BackColor = SystemColors.Window
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        ' Three equal rows hold exam/template, name/status and current/locked.
        For rowIndex As Integer = 0 To 2
            TableLayoutPanelEditor.RowStyles.Add(New RowStyle(SizeType.Percent, 33.3333))
        Next

        ConfigureEditorLabels()
        ConfigureEditorInputs()
        AddEditorControlsToLayout()
        PanelEditorHost.Controls.Add(TableLayoutPanelEditor)
        TableLayoutPanelMain.Controls.Add(PanelEditorHost, 0, 1)
    End Sub

    Private Sub ConfigureEditorLabels()
        ConfigureFieldLabel(LabelExamCaption, "Exam:")
        ConfigureFieldLabel(LabelSourceTemplateCaption, "Source Template:")
        ConfigureFieldLabel(LabelVersionNameCaption, "Version Name:")
        ConfigureFieldLabel(LabelVersionStatusCaption, "Version Status:")
        ConfigureFieldLabel(LabelIsCurrentCaption, "Current Version:")
        ConfigureFieldLabel(LabelIsLockedCaption, "Version Lock:")
    End Sub

    ''' <summary>
    ''' Shared helper so every caption gets the same docked, bold, left-middle look; each call
    ''' creates its own Font instance.
    ''' </summary>
    Private Shared Sub ConfigureFieldLabel(targetLabel As Label,
                                           captionText As String)
        targetLabel.AutoSize = False
        targetLabel.Dock = DockStyle.Fill
        targetLabel.Margin = New Padding(4)
        targetLabel.TextAlign = ContentAlignment.MiddleLeft
        targetLabel.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        targetLabel.Text = captionText
    End Sub

    Private Sub ConfigureEditorInputs()
        ComboBoxExam.Name = "ComboBoxExam"
        ComboBoxExam.Dock = DockStyle.Fill
        ComboBoxExam.Margin = New Padding(4, 8, 4, 8)
        ' DropDownList restricts the choice to bound SelectionItem objects, so GetSelectedItemID
        ' only ever sees a SelectionItem or no selection.
        ComboBoxExam.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxExam.DisplayMember = "DisplayText"
        ComboBoxExam.ValueMember = "ItemID"

        ComboBoxSourceTemplate.Name = "ComboBoxSourceTemplate"
        ComboBoxSourceTemplate.Dock = DockStyle.Fill
        ComboBoxSourceTemplate.Margin = New Padding(4, 8, 4, 8)
        ComboBoxSourceTemplate.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxSourceTemplate.DisplayMember = "DisplayText"
        ComboBoxSourceTemplate.ValueMember = "ItemID"

        TextBoxVersionName.Name = "TextBoxVersionName"
        TextBoxVersionName.Dock = DockStyle.Fill
        TextBoxVersionName.Margin = New Padding(4, 9, 4, 9)
        TextBoxVersionName.BorderStyle = BorderStyle.FixedSingle
        ' Caps the typed name at 250 characters before NormalizeOptionalText trims it.
        TextBoxVersionName.MaxLength = 250

        ComboBoxVersionStatus.Name = "ComboBoxVersionStatus"
        ComboBoxVersionStatus.Dock = DockStyle.Fill
        ComboBoxVersionStatus.Margin = New Padding(4, 8, 4, 8)
        ComboBoxVersionStatus.DropDownStyle = ComboBoxStyle.DropDownList
        ' These four strings are the only statuses the editor can produce; "Archived" must match
        ' the ordinal comparisons in ApplyVersionStatusRules, ReadAndValidateEditor and
        ' UpdateActionAvailability exactly.
        ComboBoxVersionStatus.Items.AddRange(New Object() {"Draft", "Ready", "Printed", "Archived"})

        CheckBoxIsCurrent.Name = "CheckBoxIsCurrent"
        CheckBoxIsCurrent.AutoSize = True
        CheckBoxIsCurrent.Anchor = AnchorStyles.Left
        CheckBoxIsCurrent.Margin = New Padding(8, 4, 4, 4)
        CheckBoxIsCurrent.Text = "Use this as the current version for the exam"

        CheckBoxIsLocked.Name = "CheckBoxIsLocked"
        CheckBoxIsLocked.AutoSize = True
        CheckBoxIsLocked.Anchor = AnchorStyles.Left
        CheckBoxIsLocked.Margin = New Padding(8, 4, 4, 4)
        CheckBoxIsLocked.Text = "Lock this version permanently"
    End Sub

    Private Sub AddEditorControlsToLayout()
        TableLayoutPanelEditor.Controls.Add(LabelExamCaption, 0, 0)
        TableLayoutPanelEditor.Controls.Add(ComboBoxExam, 1, 0)
        TableLayoutPanelEditor.Controls.Add(LabelSourceTemplateCaption, 2, 0)
        TableLayoutPanelEditor.Controls.Add(ComboBoxSourceTemplate, 3, 0)
        TableLayoutPanelEditor.Controls.Add(LabelVersionNameCaption, 0, 1)
        TableLayoutPanelEditor.Controls.Add(TextBoxVersionName, 1, 1)
        TableLayoutPanelEditor.Controls.Add(LabelVersionStatusCaption, 2, 1)
        TableLayoutPanelEditor.Controls.Add(ComboBoxVersionStatus, 3, 1)
        TableLayoutPanelEditor.Controls.Add(LabelIsCurrentCaption, 0, 2)
        TableLayoutPanelEditor.Controls.Add(CheckBoxIsCurrent, 1, 2)
        TableLayoutPanelEditor.Controls.Add(LabelIsLockedCaption, 2, 2)
        TableLayoutPanelEditor.Controls.Add(CheckBoxIsLocked, 3, 2)
    End Sub

    Private Sub ConfigureSnapshotPreview()
        PanelSnapshotHost.Name = "PanelSnapshotHost"
        PanelSnapshotHost.Dock = DockStyle.Fill
        PanelSnapshotHost.Margin = New Padding(0, 0, 0, 10)
        PanelSnapshotHost.Padding = New Padding(12)
        PanelSnapshotHost.BorderStyle = BorderStyle.FixedSingle
        PanelSnapshotHost.BackColor = SystemColors.Window

        TableLayoutPanelSnapshot.Name = "TableLayoutPanelSnapshot"
        TableLayoutPanelSnapshot.Dock = DockStyle.Fill
        ' Three label/value pairs share the width: 145 px captions and three value columns of a
        ' third each; the JSON box later spans the five columns after its caption.
        TableLayoutPanelSnapshot.ColumnCount = 6
        TableLayoutPanelSnapshot.RowCount = 3
        TableLayoutPanelSnapshot.BackColor = SystemColors.Window
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333))
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333))
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        TableLayoutPanelSnapshot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333))
        ' A 34 px title row, a 48 px row for profile, width and height, and the remaining height
        ' for the layout JSON.
        TableLayoutPanelSnapshot.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        TableLayoutPanelSnapshot.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        TableLayoutPanelSnapshot.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ConfigureSnapshotControls()
        AddSnapshotControlsToLayout()
        PanelSnapshotHost.Controls.Add(TableLayoutPanelSnapshot)
        TableLayoutPanelMain.Controls.Add(PanelSnapshotHost, 0, 2)
    End Sub

    Private Sub ConfigureSnapshotControls()
        LabelSnapshotTitle.Name = "LabelSnapshotTitle"
        LabelSnapshotTitle.Dock = DockStyle.Fill
        LabelSnapshotTitle.Margin = New Padding(4, 0, 4, 0)
        LabelSnapshotTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelSnapshotTitle.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
        LabelSnapshotTitle.ForeColor = Color.FromArgb(45, 62, 80)
        LabelSnapshotTitle.Text = "Template Snapshot Preview"

        ConfigureFieldLabel(LabelSnapshotPageProfileCaption, "Page Profile:")
        ConfigureFieldLabel(LabelSnapshotWidthCaption, "Width (mm):")
        ConfigureFieldLabel(LabelSnapshotHeightCaption, "Height (mm):")
        ConfigureFieldLabel(LabelSnapshotJsonCaption, "Layout JSON:")

        ConfigureReadOnlySnapshotTextBox(TextBoxSnapshotPageProfile, "TextBoxSnapshotPageProfile")
        ConfigureReadOnlySnapshotTextBox(TextBoxSnapshotWidthMm, "TextBoxSnapshotWidthMm")
        ConfigureReadOnlySnapshotTextBox(TextBoxSnapshotHeightMm, "TextBoxSnapshotHeightMm")
        ' Right alignment keeps the millimetre values lined up on their decimal digits.
        TextBoxSnapshotWidthMm.TextAlign = HorizontalAlignment.Right
        TextBoxSnapshotHeightMm.TextAlign = HorizontalAlignment.Right

        TextBoxSnapshotJson.Name = "TextBoxSnapshotJson"
        TextBoxSnapshotJson.Dock = DockStyle.Fill
        TextBoxSnapshotJson.Margin = New Padding(4, 5, 4, 4)
        ' Multiline with both scroll bars and no word wrap, so long JSON lines scroll sideways
        ' instead of reflowing; Consolas keeps indentation readable.
        TextBoxSnapshotJson.Multiline = True
        TextBoxSnapshotJson.ReadOnly = True
        TextBoxSnapshotJson.ScrollBars = ScrollBars.Both
        TextBoxSnapshotJson.WordWrap = False
        TextBoxSnapshotJson.BorderStyle = BorderStyle.FixedSingle
        TextBoxSnapshotJson.BackColor = Color.FromArgb(248, 248, 248)
        TextBoxSnapshotJson.Font = New Font("Consolas", 9, FontStyle.Regular)
    End Sub

    Private Shared Sub ConfigureReadOnlySnapshotTextBox(targetTextBox As TextBox,
                                                        controlName As String)
        targetTextBox.Name = controlName
        targetTextBox.Dock = DockStyle.Fill
        targetTextBox.Margin = New Padding(4, 8, 4, 8)
        targetTextBox.ReadOnly = True
        targetTextBox.BorderStyle = BorderStyle.FixedSingle
        targetTextBox.BackColor = Color.FromArgb(248, 248, 248)
    End Sub

    Private Sub AddSnapshotControlsToLayout()
        TableLayoutPanelSnapshot.Controls.Add(LabelSnapshotTitle, 0, 0)
        ' The title spans all six columns so it sits above every field pair.
        TableLayoutPanelSnapshot.SetColumnSpan(LabelSnapshotTitle, 6)

        TableLayoutPanelSnapshot.Controls.Add(LabelSnapshotPageProfileCaption, 0, 1)
        TableLayoutPanelSnapshot.Controls.Add(TextBoxSnapshotPageProfile, 1, 1)
        TableLayoutPanelSnapshot.Controls.Add(LabelSnapshotWidthCaption, 2, 1)
        TableLayoutPanelSnapshot.Controls.Add(TextBoxSnapshotWidthMm, 3, 1)
        TableLayoutPanelSnapshot.Controls.Add(LabelSnapshotHeightCaption, 4, 1)
        TableLayoutPanelSnapshot.Controls.Add(TextBoxSnapshotHeightMm, 5, 1)

        TableLayoutPanelSnapshot.Controls.Add(LabelSnapshotJsonCaption, 0, 2)
        TableLayoutPanelSnapshot.Controls.Add(TextBoxSnapshotJson, 1, 2)
        TableLayoutPanelSnapshot.SetColumnSpan(TextBoxSnapshotJson, 5)
    End Sub

    Private Sub ConfigureCommandButtons()
        FlowLayoutPanelCommands.Name = "FlowLayoutPanelCommands"
        FlowLayoutPanelCommands.Dock = DockStyle.Fill
        FlowLayoutPanelCommands.Margin = New Padding(0, 0, 0, 10)
        FlowLayoutPanelCommands.Padding = New Padding(0, 7, 0, 7)
        FlowLayoutPanelCommands.FlowDirection = FlowDirection.LeftToRight
        ' No wrapping plus AutoScroll keeps the six buttons on one row; they need 775 px of button
        ' width plus 60 px of right margins, and a narrower panel scrolls instead.
        FlowLayoutPanelCommands.WrapContents = False
        FlowLayoutPanelCommands.AutoScroll = True

        ConfigureCommandButton(ButtonAddVersion, "ButtonAddVersion", "Create Version", 155)
        ConfigureCommandButton(ButtonUpdateVersion, "ButtonUpdateVersion", "Update", 120)
        ConfigureCommandButton(ButtonArchiveVersion, "ButtonArchiveVersion", "Archive", 130)
        ConfigureCommandButton(ButtonClear, "ButtonClear", "Clear", 120)
        ConfigureCommandButton(ButtonTemplates, "ButtonTemplates", "Templates...", 130)
        ConfigureCommandButton(ButtonClose, "ButtonClose", "Close", 120)

        ButtonAddVersion.BackColor = Color.Honeydew
        ButtonUpdateVersion.BackColor = Color.AliceBlue
        ButtonArchiveVersion.BackColor = Color.MistyRose

        FlowLayoutPanelCommands.Controls.Add(ButtonAddVersion)
        FlowLayoutPanelCommands.Controls.Add(ButtonUpdateVersion)
        FlowLayoutPanelCommands.Controls.Add(ButtonArchiveVersion)
        FlowLayoutPanelCommands.Controls.Add(ButtonClear)
        FlowLayoutPanelCommands.Controls.Add(ButtonTemplates)
        FlowLayoutPanelCommands.Controls.Add(ButtonClose)
        TableLayoutPanelMain.Controls.Add(FlowLayoutPanelCommands, 0, 3)
    End Sub

    ''' <summary>
    ''' UseVisualStyleBackColor is turned off so the BackColor set afterwards on Create, Update and
    ''' Archive actually shows.
    ''' </summary>
    Private Shared Sub ConfigureCommandButton(targetButton As Button,
                                              controlName As String,
                                              captionText As String,
                                              buttonWidth As Integer)
        targetButton.Name = controlName
        targetButton.AutoSize = False
        targetButton.Size = New Size(buttonWidth, 40)
        targetButton.Margin = New Padding(0, 0, 10, 0)
        targetButton.FlatStyle = FlatStyle.Standard
        targetButton.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        targetButton.Text = captionText
        targetButton.UseVisualStyleBackColor = False
    End Sub

    Private Sub ConfigureVersionGrid()
        DataGridViewVersions.Name = "DataGridViewVersions"
        DataGridViewVersions.Dock = DockStyle.Fill
        DataGridViewVersions.Margin = New Padding(0)
        DataGridViewVersions.BackgroundColor = SystemColors.Window
        DataGridViewVersions.BorderStyle = BorderStyle.Fixed3D
        ' Only the columns defined in AddVersionGridColumns appear; each finds its value through
        ' DataPropertyName on ExamSheetVersionRecord.
        DataGridViewVersions.AutoGenerateColumns = False
        DataGridViewVersions.AllowUserToAddRows = False
        DataGridViewVersions.AllowUserToDeleteRows = False
        DataGridViewVersions.AllowUserToResizeRows = False
        ' The grid is for selection only; all edits go through the editor panel and the
        ' repository.
        DataGridViewVersions.ReadOnly = True
        DataGridViewVersions.MultiSelect = False
        DataGridViewVersions.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewVersions.RowHeadersVisible = False
        DataGridViewVersions.ColumnHeadersHeight = 40
        DataGridViewVersions.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewVersions.RowTemplate.Height = 32
        DataGridViewVersions.EnableHeadersVisualStyles = False
        DataGridViewVersions.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5, FontStyle.Bold)
        DataGridViewVersions.ColumnHeadersDefaultCellStyle.BackColor = Color.Gainsboro
        DataGridViewVersions.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)

        AddVersionGridColumns()
        ' The record type is given before the grid binds, so the columns find their properties
        ' while the list is still empty (Mono leaves bound cells blank otherwise).
        BindingSourceVersions.DataSource = GetType(ExamSheetVersionRecord)
        DataGridViewVersions.DataSource = BindingSourceVersions
        TableLayoutPanelMain.Controls.Add(DataGridViewVersions, 0, 4)
    End Sub

    Private Sub AddVersionGridColumns()
        ' The ID column is kept but hidden, so the key is bound without taking screen space.
        Dim versionIDColumn As DataGridViewTextBoxColumn = CreateGridTextColumn("ColumnVersionID", "ID",
                                                                               "ExamSheetVersionID", 60)
        versionIDColumn.Visible = False
        DataGridViewVersions.Columns.Add(versionIDColumn)
        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnSubjectName", "Subject",
                                                             "SubjectName", 145))

        Dim examColumn As DataGridViewTextBoxColumn = CreateGridTextColumn("ColumnExamTitle", "Exam",
                                                                           "ExamTitle", 240)
        ' The exam title column absorbs spare width and never shrinks below 200 px.
        examColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        examColumn.MinimumWidth = 200
        DataGridViewVersions.Columns.Add(examColumn)

        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnVersionNumber", "Version",
                                                             "VersionNumber", 80))
        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnVersionName", "Version Name",
                                                             "VersionName", 160))
        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnSourceTemplate", "Source Template",
                                                             "SourceTemplateName", 190))
        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnPageProfile", "Profile",
                                                             "PageProfileSnapshot", 95))
        DataGridViewVersions.Columns.Add(CreateGridTextColumn("ColumnVersionStatus", "Status",
                                                             "VersionStatus", 95))

        Dim currentColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "ColumnIsCurrent",
            .HeaderText = "Current",
            .DataPropertyName = "IsCurrent",
            .Width = 80,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
        DataGridViewVersions.Columns.Add(currentColumn)

        Dim lockedColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "ColumnIsLocked",
            .HeaderText = "Locked",
            .DataPropertyName = "IsLocked",
            .Width = 80,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
        DataGridViewVersions.Columns.Add(lockedColumn)
    End Sub

    ''' <summary>
    ''' Every text column is read-only with automatic sort mode; only name, header, bound property
    ''' and width differ.
    ''' </summary>
    Private Shared Function CreateGridTextColumn(columnName As String,
                                                 headerText As String,
                                                 dataPropertyName As String,
                                                 columnWidth As Integer) _
                                                 As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {
            .Name = columnName,
            .HeaderText = headerText,
            .DataPropertyName = dataPropertyName,
            .Width = columnWidth,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
    End Function

    Private Sub ConfigureFooter()
        TableLayoutPanelFooter.Name = "TableLayoutPanelFooter"
        TableLayoutPanelFooter.Dock = DockStyle.Fill
        TableLayoutPanelFooter.Margin = New Padding(0, 6, 0, 0)
        TableLayoutPanelFooter.ColumnCount = 2
        TableLayoutPanelFooter.RowCount = 1
        ' The version count takes 40% on the left and the status message 60% on the right,
        ' ellipsised when too long.
        TableLayoutPanelFooter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        TableLayoutPanelFooter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        TableLayoutPanelFooter.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        LabelVersionCount.Name = "LabelVersionCount"
        LabelVersionCount.Dock = DockStyle.Fill
        LabelVersionCount.TextAlign = ContentAlignment.MiddleLeft
        LabelVersionCount.Font = New Font(Font.FontFamily, 9.5, FontStyle.Bold)
        LabelVersionCount.Text = "Stored versions: 0"

        LabelStatusMessage.Name = "LabelStatusMessage"
        LabelStatusMessage.Dock = DockStyle.Fill
        LabelStatusMessage.TextAlign = ContentAlignment.MiddleRight
        LabelStatusMessage.AutoEllipsis = True
        LabelStatusMessage.Text = "Ready."

        TableLayoutPanelFooter.Controls.Add(LabelVersionCount, 0, 0)
        TableLayoutPanelFooter.Controls.Add(LabelStatusMessage, 1, 0)
        TableLayoutPanelMain.Controls.Add(TableLayoutPanelFooter, 0, 5)
    End Sub

    ''' <summary>
    ''' Handlers are attached in code rather than with Handles clauses; ButtonTemplates_Click also
    ''' calls the Load handler directly to reload everything.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler Load, AddressOf FormExamSheetVersionsManager_Load
        AddHandler ComboBoxSourceTemplate.SelectedIndexChanged, AddressOf ComboBoxSourceTemplate_SelectedIndexChanged
        AddHandler ComboBoxVersionStatus.SelectedIndexChanged, AddressOf ComboBoxVersionStatus_SelectedIndexChanged
        AddHandler ButtonAddVersion.Click, AddressOf ButtonAddVersion_Click
        AddHandler ButtonUpdateVersion.Click, AddressOf ButtonUpdateVersion_Click
        AddHandler ButtonArchiveVersion.Click, AddressOf ButtonArchiveVersion_Click
        AddHandler ButtonClear.Click, AddressOf ButtonClear_Click
        AddHandler ButtonTemplates.Click, AddressOf ButtonTemplates_Click
        AddHandler ButtonClose.Click, AddressOf ButtonClose_Click
        AddHandler DataGridViewVersions.SelectionChanged, AddressOf DataGridViewVersions_SelectionChanged
        AddHandler DataGridViewVersions.CellDoubleClick, AddressOf DataGridViewVersions_CellDoubleClick
    End Sub

    ''' <summary>
    ''' Order matters: selection sources must be loaded before ResetEditor picks the first exam and
    ''' template and before UpdateActionAvailability reads their counts.
    ''' </summary>
    Private Sub FormExamSheetVersionsManager_Load(sender As Object,
                                                  e As EventArgs)
        Try
            LoadSelectionSources()
            LoadAllVersions()
            ResetEditor()

            ' Missing exams are reported before missing templates; the editor still opens, but
            ' UpdateActionAvailability leaves creation disabled in either case.
            If _activeExams.Count = 0 Then
                SetStatusMessage("No active exams are available. Create an active exam first.", True)
            ElseIf _activeTemplates.Count = 0 Then
                SetStatusMessage("No active answer-sheet templates are available.", True)
            Else
                SetStatusMessage("Ready.")
            End If
        Catch exception As Exception
            ' Any repository failure switches off every write action and both pickers, then
            ' reports the message in the footer and a dialog.
            DisableAllActions()
            SetStatusMessage(exception.Message, True)
            ShowErrorMessage(exception)
        End Try
    End Sub

    Private Sub LoadSelectionSources()
        _activeExams = ExamRepository.GetActiveExams()
        _activeTemplates = AnswerSheetTemplateRepository.GetActiveTemplates()
        BindExamSelectionItems()
        BindTemplateSelectionItems()
    End Sub

    Private Sub BindExamSelectionItems()
        Dim selectionItems As New List(Of SelectionItem)()

        For Each exam As ExamRecord In _activeExams
            ' Example: subject "Physics", title "Midterm" and code "PH1" give "Physics — Midterm
            ' [PH1]"; a blank code leaves just "Physics — Midterm".
            Dim displayText As String = $"{exam.SubjectName} — {exam.ExamTitle}"
            If Not String.IsNullOrWhiteSpace(exam.ExamCode) Then
                displayText &= $" [{exam.ExamCode}]"
            End If

            selectionItems.Add(New SelectionItem() With {
                .ItemID = exam.ExamID,
                .DisplayText = displayText
            })
        Next

        ' Clearing DataSource before assigning the new list makes the combo drop its old items;
        ' the display and value members are set again so the new binding shows DisplayText and
        ' uses ItemID.
        ComboBoxExam.DataSource = Nothing
        ComboBoxExam.DataSource = selectionItems
        ComboBoxExam.DisplayMember = "DisplayText"
        ComboBoxExam.ValueMember = "ItemID"
    End Sub

    Private Sub BindTemplateSelectionItems()
        Dim selectionItems As New List(Of SelectionItem)()

        For Each template As AnswerSheetTemplateRecord In _activeTemplates
            ' Template entries show the name and page profile, separated by a dash.
            selectionItems.Add(New SelectionItem() With {
                .ItemID = template.TemplateID,
                .DisplayText = $"{template.TemplateName} — {template.PageProfile}"
            })
        Next

        ComboBoxSourceTemplate.DataSource = Nothing
        ComboBoxSourceTemplate.DataSource = selectionItems
        ComboBoxSourceTemplate.DisplayMember = "DisplayText"
        ComboBoxSourceTemplate.ValueMember = "ItemID"
    End Sub

    Private Sub LoadAllVersions()
        ' Reads the full list again on every call, so the grid always shows repository state after
        ' each write.
        _allVersions = ExamSheetVersionRepository.GetAllVersions()
        BindAllVersions()
    End Sub

    Private Sub BindAllVersions()
        _isLoadingData = True

        Try
            ' The previous binding is cleared before the freshly loaded list is assigned.
            BindingSourceVersions.DataSource = Nothing
            BindingSourceVersions.DataSource = _allVersions
            ' Binding can leave a row selected; clearing it keeps the editor in whatever mode the
            ' caller sets, and since _isLoadingData is still True the SelectionChanged this raises
            ' is ignored.
            DataGridViewVersions.ClearSelection()
            LabelVersionCount.Text = $"Stored versions: {_allVersions.Count}"
        Finally
            _isLoadingData = False
        End Try
    End Sub

    Private Sub ComboBoxSourceTemplate_SelectedIndexChanged(sender As Object,
                                                            e As EventArgs)
        If _isLoadingEditor Then Return

        ' Only in new-version mode does the preview follow the template picker; in edit mode it
        ' keeps showing the snapshot stored with the version.
        If _selectedVersionID <= 0 Then
            UpdateSnapshotFromSelectedTemplate()
        End If
    End Sub

    Private Sub ComboBoxVersionStatus_SelectedIndexChanged(sender As Object,
                                                           e As EventArgs)
        If _isLoadingEditor Then Return
        ApplyVersionStatusRules()
    End Sub

    ''' <summary>
    ''' Derives the rule from the status combo's text: an archived version cannot be current, so its
    ''' Current checkbox is cleared and disabled, and any other status re-enables it.
    ''' </summary>
    Private Sub ApplyVersionStatusRules()
        Dim isArchived As Boolean = String.Equals(TryCast(ComboBoxVersionStatus.SelectedItem, String),
                                                  "Archived", StringComparison.Ordinal)

        If isArchived Then
            CheckBoxIsCurrent.Checked = False
        End If

        CheckBoxIsCurrent.Enabled = Not isArchived
    End Sub

    ''' <summary>
    ''' Looks the picked template up in the loaded active list; when nothing is picked or the ID is
    ''' not in the list, the preview is emptied.
    ''' </summary>
    Private Sub UpdateSnapshotFromSelectedTemplate()
        Dim selectedTemplateID As Integer = GetSelectedItemID(ComboBoxSourceTemplate)
        Dim selectedTemplate As AnswerSheetTemplateRecord = FindActiveTemplateByID(selectedTemplateID)

        If selectedTemplate Is Nothing Then
            ClearSnapshotPreview()
            Return
        End If

        DisplaySnapshotValues(selectedTemplate.PageProfile,
                             selectedTemplate.LogicalWidthMm,
                             selectedTemplate.LogicalHeightMm,
                             selectedTemplate.LayoutDefinitionJson)
    End Sub

    ''' <summary>
    ''' Linear search over the active templates only; an ID of 0 from an empty picker returns
    ''' Nothing.
    ''' </summary>
    Private Function FindActiveTemplateByID(templateID As Integer) As AnswerSheetTemplateRecord
        For Each template As AnswerSheetTemplateRecord In _activeTemplates
            If template.TemplateID = templateID Then
                Return template
            End If
        Next
        Return Nothing
    End Function

    Private Sub DisplaySnapshotValues(pageProfile As String,
                                      widthMm As Double,
                                      heightMm As Double,
                                      layoutJson As String)
        TextBoxSnapshotPageProfile.Text = pageProfile
        ' Formatted with up to three decimals in the user's culture: 210 shows as "210", 297.5 as
        ' "297.5", and 12.34567 as "12.346".
        TextBoxSnapshotWidthMm.Text = widthMm.ToString("0.###", CultureInfo.CurrentCulture)
        TextBoxSnapshotHeightMm.Text = heightMm.ToString("0.###", CultureInfo.CurrentCulture)
        ' A null layout shows as an empty JSON object, so the box never shows blank for a template
        ' or version that has one.
        TextBoxSnapshotJson.Text = If(layoutJson, "{}")
    End Sub

    Private Sub ClearSnapshotPreview()
        TextBoxSnapshotPageProfile.Clear()
        TextBoxSnapshotWidthMm.Clear()
        TextBoxSnapshotHeightMm.Clear()
        TextBoxSnapshotJson.Clear()
    End Sub

    Private Sub ButtonAddVersion_Click(sender As Object,
                                       e As EventArgs)
        Try
            ' Validation throws on bad input, so the repository is only called with a picked exam,
            ' a picked template and a non-empty status.
            Dim editorValues As VersionEditorValues = ReadAndValidateEditor()
            ' The repository creates the version from the chosen template and returns its new ID,
            ' which is shown in the footer.
            Dim newVersionID As Integer = ExamSheetVersionRepository.AddVersionFromTemplate(editorValues.ExamID,
                                                                                            editorValues.SourceTemplateID,
                                                                                            editorValues.VersionName,
                                                                                            editorValues.VersionStatus,
                                                                                            editorValues.IsCurrent,
                                                                                            editorValues.IsLocked)
            ' On success the grid reloads and the editor returns to new-version mode; on failure
            ' the typed values stay in place for correction.
            LoadAllVersions()
            ResetEditor()
            SetStatusMessage($"Exam-sheet version created successfully. ID: {newVersionID}")
        Catch exception As Exception
            SetStatusMessage(exception.Message, True)
            ShowErrorMessage(exception)
        End Try
    End Sub

    Private Sub ButtonUpdateVersion_Click(sender As Object,
                                          e As EventArgs)
        ' Update needs a version loaded from the grid; new-version mode gets a footer message
        ' instead of an exception.
        If _selectedVersionID <= 0 Then
            SetStatusMessage("Select an exam-sheet version before updating.", True)
            Return
        End If

        Try
            ' Validation still requires a picked exam and template even though Update does not
            ' send them, so a version whose exam or template is not in the active lists fails here
            ' with the matching message.
            Dim editorValues As VersionEditorValues = ReadAndValidateEditor()
            ' Only name, status, current flag and lock flag are sent; the exam and template stay
            ' as stored, which matches their pickers being disabled in edit mode.
            ExamSheetVersionRepository.UpdateVersion(_selectedVersionID,
                                                     editorValues.VersionName,
                                                     editorValues.VersionStatus,
                                                     editorValues.IsCurrent,
                                                     editorValues.IsLocked)
            LoadAllVersions()
            ResetEditor()
            SetStatusMessage("Exam-sheet version updated successfully.")
        Catch exception As Exception
            SetStatusMessage(exception.Message, True)
            ShowErrorMessage(exception)
        End Try
    End Sub

    Private Sub ButtonArchiveVersion_Click(sender As Object,
                                           e As EventArgs)
        If _selectedVersionID <= 0 Then
            SetStatusMessage("Select an exam-sheet version before archiving.", True)
            Return
        End If

        ' The version is taken from the loaded list to fill the confirmation text with its number
        ' and exam title.
        Dim selectedVersion As ExamSheetVersionRecord = FindVersionByID(_selectedVersionID)
        If selectedVersion Is Nothing Then
            SetStatusMessage("The selected version could not be found.", True)
            Return
        End If

        ' The warning dialog defaults to its second button, so pressing Enter does not archive.
        Dim confirmationResult As DialogResult =
            MessageBox.Show(Me,
                            OMRMessageBoxText.F("M009", "Archive version {0} of '{1}'?\n\nThe version will remain permanently stored in the database.", selectedVersion.VersionNumber, selectedVersion.ExamTitle),
                            OMRMessageBoxText.T("M010", "Confirm Archive"),
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Warning,
                            MessageBoxDefaultButton.Button2)

        If confirmationResult <> DialogResult.Yes Then Return

        Try
            ' Archiving goes through the repository by ID, then the list is reloaded and the
            ' editor reset, exactly like the other write actions.
            ExamSheetVersionRepository.ArchiveVersion(_selectedVersionID)
            LoadAllVersions()
            ResetEditor()
            SetStatusMessage("Exam-sheet version archived successfully.")
        Catch exception As Exception
            SetStatusMessage(exception.Message, True)
            ShowErrorMessage(exception)
        End Try
    End Sub

    Private Sub ButtonClear_Click(sender As Object,
                                  e As EventArgs)
        ResetEditor()
        SetStatusMessage("Editor cleared. New-version mode is active.")
    End Sub

    ''' <summary>
    ''' Versions are created from active answer-sheet templates, so their manager opens from here and
    ''' the template list is reloaded when it closes.
    ''' </summary>
    Private Sub ButtonTemplates_Click(sender As Object,
                                      e As EventArgs)
        ' The templates dialog is modal and disposed as soon as it closes.
        Using templatesForm As New FormAnswerSheetTemplatesManager()
            templatesForm.ShowDialog(Me)
        End Using
        ' Running the Load handler again reloads exams, templates and versions and resets the
        ' editor, so a version being edited drops back to new-version mode; repository errors are
        ' handled by that handler's own try/catch.
        FormExamSheetVersionsManager_Load(Me, EventArgs.Empty)
    End Sub

    Private Sub ButtonClose_Click(sender As Object,
                                  e As EventArgs)
        Close()
    End Sub

    Private Sub DataGridViewVersions_SelectionChanged(sender As Object,
                                                      e As EventArgs)
        ' Selections raised while the grid is rebound are ignored; user selections load the row
        ' into the editor.
        If _isLoadingData Then Return
        LoadSelectedVersionFromGrid()
    End Sub

    Private Sub DataGridViewVersions_CellDoubleClick(sender As Object,
                                                     e As DataGridViewCellEventArgs)
        ' A double-click on the column header row (RowIndex -1) is ignored; a data row is loaded
        ' and the cursor moved to the name box.
        If e.RowIndex < 0 Then Return
        LoadSelectedVersionFromGrid()
        TextBoxVersionName.Focus()
    End Sub

    Private Sub LoadSelectedVersionFromGrid()
        ' MultiSelect is off, so at most one row is selected and index 0 is that row.
        If DataGridViewVersions.SelectedRows.Count = 0 Then Return

        ' Rows are bound to ExamSheetVersionRecord objects; anything else is ignored.
        Dim selectedVersion As ExamSheetVersionRecord =
            TryCast(DataGridViewVersions.SelectedRows(0).DataBoundItem, ExamSheetVersionRecord)

        If selectedVersion Is Nothing Then Return

        PopulateEditorFromVersion(selectedVersion)
    End Sub

    Private Sub PopulateEditorFromVersion(version As ExamSheetVersionRecord)
        ' The flag stops the combo handlers from replacing the stored snapshot with live template
        ' values while fields are assigned.
        _isLoadingEditor = True

        Try
            _selectedVersionID = version.ExamSheetVersionID
            ' The stored lock is captured before the checkbox is set, so UpdateActionAvailability
            ' can disable the lock box for versions already locked.
            _selectedVersionWasLocked = version.IsLocked

            ' If the version's exam or template is not in the active lists, the picker is left
            ' with no selection.
            SelectComboBoxItemByID(ComboBoxExam, version.ExamID)
            SelectComboBoxItemByID(ComboBoxSourceTemplate, version.SourceTemplateID)
            TextBoxVersionName.Text = If(version.VersionName, String.Empty)
            ComboBoxVersionStatus.SelectedItem = version.VersionStatus
            CheckBoxIsCurrent.Checked = version.IsCurrent
            CheckBoxIsLocked.Checked = version.IsLocked
            ' The preview shows the snapshot saved with the version, not the current state of its
            ' source template.
            DisplaySnapshotValues(version.PageProfileSnapshot,
                                 version.LogicalWidthMmSnapshot,
                                 version.LogicalHeightMmSnapshot,
                                 version.LayoutDefinitionSnapshotJson)
        Finally
            _isLoadingEditor = False
        End Try

        ' Rules and availability run after the flag is cleared, so an archived version ends up
        ' with Current unchecked and disabled, and Update, Archive and the lock box reflect the
        ' selection.
        ApplyVersionStatusRules()
        UpdateActionAvailability()
        SetStatusMessage($"Selected version ID: {version.ExamSheetVersionID}")
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, moving focus to the offending control
    ''' before throwing; the button handlers catch the exception and report it.
    ''' </summary>
    Private Function ReadAndValidateEditor() As VersionEditorValues
        Dim selectedExamID As Integer = GetSelectedItemID(ComboBoxExam)
        If selectedExamID <= 0 Then
            ComboBoxExam.Focus()
            Throw New ArgumentException("An active exam must be selected.")
        End If

        Dim selectedTemplateID As Integer = GetSelectedItemID(ComboBoxSourceTemplate)
        If selectedTemplateID <= 0 Then
            ComboBoxSourceTemplate.Focus()
            Throw New ArgumentException("An active source template must be selected.")
        End If

        Dim versionStatus As String = TryCast(ComboBoxVersionStatus.SelectedItem, String)
        If String.IsNullOrWhiteSpace(versionStatus) Then
            ComboBoxVersionStatus.Focus()
            Throw New ArgumentException("Version status is required.")
        End If

        ' The same archived-cannot-be-current rule the UI enforces is checked again here, so the
        ' combination never reaches the repository.
        If String.Equals(versionStatus, "Archived", StringComparison.Ordinal) AndAlso CheckBoxIsCurrent.Checked Then
            Throw New InvalidOperationException("An archived version cannot be the current version.")
        End If

        ' The version name is optional: blank becomes Nothing and anything else is trimmed.
        Return New VersionEditorValues() With {
            .ExamID = selectedExamID,
            .SourceTemplateID = selectedTemplateID,
            .VersionName = NormalizeOptionalText(TextBoxVersionName.Text),
            .VersionStatus = versionStatus,
            .IsCurrent = CheckBoxIsCurrent.Checked,
            .IsLocked = CheckBoxIsLocked.Checked
        }
    End Function

    ''' <summary>
    ''' Example: "  Set A  " becomes "Set A", while "", "   " or Nothing become Nothing.
    ''' </summary>
    Private Shared Function NormalizeOptionalText(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' Returns 0 when nothing is selected; callers treat any value of 0 or less as no selection.
    ''' </summary>
    Private Shared Function GetSelectedItemID(sourceComboBox As ComboBox) As Integer
        Dim selectedItem As SelectionItem = TryCast(sourceComboBox.SelectedItem, SelectionItem)

        If selectedItem Is Nothing Then
            Return 0
        End If

        Return selectedItem.ItemID
    End Function

    ''' <summary>
    ''' Selects the first item whose ItemID matches; when none does, the selection is cleared to -1
    ''' rather than left on the previous item.
    ''' </summary>
    Private Shared Sub SelectComboBoxItemByID(targetComboBox As ComboBox,
                                              itemID As Integer)
        For itemIndex As Integer = 0 To targetComboBox.Items.Count - 1
            Dim selectionItem As SelectionItem = TryCast(targetComboBox.Items(itemIndex), SelectionItem)

            If selectionItem IsNot Nothing AndAlso selectionItem.ItemID = itemID Then
                targetComboBox.SelectedIndex = itemIndex
                Return
            End If
        Next

        targetComboBox.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Searches only the loaded _allVersions; returns Nothing for 0 or an ID missing since the last
    ''' reload.
    ''' </summary>
    Private Function FindVersionByID(versionID As Integer) As ExamSheetVersionRecord
        For Each versionRecord As ExamSheetVersionRecord In _allVersions
            If versionRecord.ExamSheetVersionID = versionID Then
                Return versionRecord
            End If
        Next
        Return Nothing
    End Function

    Private Sub ResetEditor()
        ' With the flag set, the picker and status changes below do not trigger their handlers;
        ' the snapshot and rules are refreshed explicitly afterwards.
        _isLoadingEditor = True

        Try
            ' Zero puts the form in new-version mode and re-enables the lock checkbox.
            _selectedVersionID = 0
            _selectedVersionWasLocked = False

            ' First exam and first template are preselected when available; an empty list leaves
            ' no selection.
            If ComboBoxExam.Items.Count > 0 Then
                ComboBoxExam.SelectedIndex = 0
            Else
                ComboBoxExam.SelectedIndex = -1
            End If

            If ComboBoxSourceTemplate.Items.Count > 0 Then
                ComboBoxSourceTemplate.SelectedIndex = 0
            Else
                ComboBoxSourceTemplate.SelectedIndex = -1
            End If

            TextBoxVersionName.Clear()
            ComboBoxVersionStatus.SelectedItem = "Draft"
            ' New versions default to Draft, current and unlocked.
            CheckBoxIsCurrent.Checked = True
            CheckBoxIsLocked.Checked = False
        Finally
            _isLoadingEditor = False
        End Try

        ' A row left selected would not reload the editor while the user works in new-version
        ' mode.
        DataGridViewVersions.ClearSelection()
        ApplyVersionStatusRules()
        ' The preview now follows the first template, since the combo handler was muted during the
        ' reset.
        UpdateSnapshotFromSelectedTemplate()
        UpdateActionAvailability()

        ' Focus moves to the exam picker only when UpdateActionAvailability left it enabled.
        If ComboBoxExam.Enabled Then
            ComboBoxExam.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Example: with version 7 loaded and a stored status of Ready, the pickers and Create are
    ''' disabled while Update and Archive are enabled; with a stored status of Archived, Archive is
    ''' disabled even if the editor combo shows another status.
    ''' </summary>
    Private Sub UpdateActionAvailability()
        Dim hasSelection As Boolean = _selectedVersionID > 0
        ComboBoxExam.Enabled = Not hasSelection AndAlso _activeExams.Count > 0
        ComboBoxSourceTemplate.Enabled = Not hasSelection AndAlso _activeTemplates.Count > 0
        ButtonAddVersion.Enabled = Not hasSelection AndAlso _activeExams.Count > 0 AndAlso _activeTemplates.Count > 0
        ButtonUpdateVersion.Enabled = hasSelection

        Dim selectedVersion As ExamSheetVersionRecord = FindVersionByID(_selectedVersionID)
        ' Archive availability uses the stored status from the loaded list, not the value
        ' currently chosen in the editor.
        ButtonArchiveVersion.Enabled = hasSelection AndAlso selectedVersion IsNot Nothing AndAlso
                                      Not String.Equals(selectedVersion.VersionStatus, "Archived",
                                                         StringComparison.Ordinal)
        ' In new-version mode the lock box is always enabled; in edit mode only when the stored
        ' version was unlocked.
        CheckBoxIsLocked.Enabled = Not _selectedVersionWasLocked
        ' Runs last so the Current checkbox's enabled state follows the status rule.
        ApplyVersionStatusRules()
    End Sub

    ''' <summary>
    ''' Used after a load failure; controls not listed here keep their current state.
    ''' </summary>
    Private Sub DisableAllActions()
        ButtonAddVersion.Enabled = False
        ButtonUpdateVersion.Enabled = False
        ButtonArchiveVersion.Enabled = False
        ComboBoxExam.Enabled = False
        ComboBoxSourceTemplate.Enabled = False
    End Sub

    ''' <summary>
    ''' Errors show in maroon and other messages in dark green, so the colour follows the latest
    ''' message.
    ''' </summary>
    Private Sub SetStatusMessage(messageText As String,
                                 Optional isError As Boolean = False)
        LabelStatusMessage.Text = messageText
        If isError Then
            LabelStatusMessage.ForeColor = Color.Maroon
        Else
            LabelStatusMessage.ForeColor = Color.DarkGreen
        End If
    End Sub

    ''' <summary>
    ''' The dialog repeats the exception message already shown in the footer.
    ''' </summary>
    Private Sub ShowErrorMessage(exception As Exception)
        MessageBox.Show(Me,
                        exception.Message,
                        OMRMessageBoxText.T("M011", "Exam Sheet Version Management"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Combo box item: ItemID is the value member and DisplayText the shown text, both named as
    ''' strings in the bindings above.
    ''' </summary>
    Private NotInheritable Class SelectionItem
        Public Property ItemID As Integer
        Public Property DisplayText As String = String.Empty
    End Class

    ''' <summary>
    ''' Validated editor input handed from ReadAndValidateEditor to the Create and Update handlers;
    ''' Update uses only name, status and the two flags.
    ''' </summary>
    Private NotInheritable Class VersionEditorValues
        Public Property ExamID As Integer
        Public Property SourceTemplateID As Integer
        Public Property VersionName As String
        Public Property VersionStatus As String = "Draft"
        Public Property IsCurrent As Boolean
        Public Property IsLocked As Boolean
    End Class
End Class
