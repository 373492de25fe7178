' Builds a template manager window entirely in code: a header, an editor panel, a row of command
' buttons, a grid of active answer-sheet templates and a status footer, all placed in one five-row
' table. Templates flow from AnswerSheetTemplateRepository into _activeTemplates, then through
' BindingSourceTemplates into the grid. Selecting a row copies that record into the editor and
' stores its ID in _selectedTemplateID. Add and Update first validate the editor into a
' TemplateEditorValues object, Deactivate needs only the stored ID, and each then calls the
' repository, reloads the list and resets the editor. Two flags, _isLoadingData and
' _isLoadingEditor, mute the grid and page-profile handlers while code, rather than the user,
' changes those controls.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms

Public Class FormAnswerSheetTemplatesManager

    ' -------------------------------------------------------------------------
    ' STATE
    ' -------------------------------------------------------------------------
    Private _activeTemplates As New List(Of AnswerSheetTemplateRecord)()
    ''' <summary>
    ''' Zero means no stored template is loaded in the editor. ResetEditor sets it to 0,
    ''' PopulateEditorFromTemplate sets it from the selected record, and Update and Deactivate
    ''' refuse to act unless it is positive.
    ''' </summary>
    Private _selectedTemplateID As Integer
    ''' <summary>
    ''' True only inside BindActiveTemplates, so selection changes raised by rebinding the grid do
    ''' not copy a row into the editor.
    ''' </summary>
    Private _isLoadingData As Boolean
    ''' <summary>
    ''' True while ResetEditor or PopulateEditorFromTemplate writes the editor, so setting the page
    ''' profile there does not trigger the standard A4 dimensions and overwrite the width and height
    ''' being loaded.
    ''' </summary>
    Private _isLoadingEditor As Boolean

    ''' <summary>
    ''' The layout code configures the control fields, so it runs after InitializeComponent;
    ''' handlers are attached last, so none of them fires while controls are being set up.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        BuildUserInterface()
        WireEvents()
    End Sub

    ' -------------------------------------------------------------------------
    ' INITIALIZATION
    ' -------------------------------------------------------------------------
    Private Sub BuildUserInterface()
        ' Layout is suspended while many properties and children change, and ResumeLayout(True) at
        ' the end performs one layout pass for the finished tree.
        SuspendLayout()

        Text = "Answer Sheet Template Management"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1100, 760)
        Size = New Size(1300, 850)
        ' Child controls that set no font of their own inherit this one, and several captions take
        ' their font family from it through Font.FontFamily.
        Font = New Font("Segoe UI", 10.0!, FontStyle.Regular, GraphicsUnit.Point)
        BackColor = SystemColors.Control
        KeyPreview = True

        ' Emptying the collection leaves TableLayoutPanelMain as the form's only direct child once
        ' it is added below.
        Controls.Clear()

        ' The main table's rows must exist before each section adds its panel to a fixed cell
        ' (column 0, rows 0 to 4), so this call comes first.
        ConfigureMainLayout()
        ConfigureHeader()
        ConfigureEditor()
        ConfigureCommandButtons()
        ConfigureTemplateGrid()
        ConfigureFooter()

        Controls.Add(TableLayoutPanelMain)
        ResumeLayout(True)
    End Sub

    Private Sub ConfigureMainLayout()
        TableLayoutPanelMain.Name = "TableLayoutPanelMain"
        TableLayoutPanelMain.Dock = DockStyle.Fill
        TableLayoutPanelMain.Padding = New Padding(12)
        TableLayoutPanelMain.ColumnCount = 1
        TableLayoutPanelMain.RowCount = 5
        TableLayoutPanelMain.BackColor = SystemColors.Control
        TableLayoutPanelMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' Row heights from top to bottom are header 82, editor 310, commands 62, grid taking all
        ' remaining height, and footer 44. Only the grid grows or shrinks when the window is
        ' resized, since the fixed rows total 498 pixels before padding.
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 82.0!))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 310.0!))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 62.0!))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        TableLayoutPanelMain.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0!))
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
        LabelWindowTitle.Font = New Font(Font.FontFamily, 17.0!, FontStyle.Bold)
        LabelWindowTitle.ForeColor = Color.White
        LabelWindowTitle.Text = "Answer Sheet Template Management"

        LabelWindowDescription.Name = "LabelWindowDescription"
        LabelWindowDescription.AutoSize = True
        LabelWindowDescription.Location = New Point(21, 43)
        LabelWindowDescription.Font = New Font(Font.FontFamily, 9.5!, FontStyle.Regular)
        LabelWindowDescription.ForeColor = Color.WhiteSmoke
        LabelWindowDescription.Text = "Create, update, review, and deactivate answer-sheet templates."

        PanelHeader.Controls.Add(LabelWindowDescription)
        PanelHeader.Controls.Add(LabelWindowTitle)
        TableLayoutPanelMain.Controls.Add(PanelHeader, 0, 0)
    End Sub

    Private Sub ConfigureEditor()
        PanelEditorHost.Name = "PanelEditorHost"
        PanelEditorHost.Dock = DockStyle.Fill
        PanelEditorHost.Margin = New Padding(0, 0, 0, 10)
        PanelEditorHost.Padding = New Padding(12)
        PanelEditorHost.BorderStyle = BorderStyle.FixedSingle
        PanelEditorHost.BackColor = SystemColors.Window

        TableLayoutPanelEditor.Name = "TableLayoutPanelEditor"
        TableLayoutPanelEditor.Dock = DockStyle.Fill
        TableLayoutPanelEditor.ColumnCount = 4
        TableLayoutPanelEditor.RowCount = 4
        TableLayoutPanelEditor.BackColor = SystemColors.Window
        ' Caption columns are fixed at 165 pixels and the two input columns share the remaining
        ' width equally.
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165.0!))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165.0!))
        TableLayoutPanelEditor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        ' Three 52-pixel rows hold the paired fields; the fourth row gives all remaining editor
        ' height to the JSON box.
        TableLayoutPanelEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!))
        TableLayoutPanelEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!))
        TableLayoutPanelEditor.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!))
        TableLayoutPanelEditor.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        ConfigureEditorLabels()
        ConfigureEditorInputs()
        AddEditorControlsToLayout()

        PanelEditorHost.Controls.Add(TableLayoutPanelEditor)
        TableLayoutPanelMain.Controls.Add(PanelEditorHost, 0, 1)
    End Sub

    Private Sub ConfigureEditorLabels()
        ConfigureFieldLabel(LabelTemplateNameCaption, "Template Name:")
        ConfigureFieldLabel(LabelPageProfileCaption, "Page Profile:")
        ConfigureFieldLabel(LabelLogicalWidthCaption, "Logical Width (mm):")
        ConfigureFieldLabel(LabelLogicalHeightCaption, "Logical Height (mm):")
        ConfigureFieldLabel(LabelTemplateStatusCaption, "Template Status:")
        ConfigureFieldLabel(LabelIsLockedCaption, "Template Lock:")
        ConfigureFieldLabel(LabelLayoutJsonCaption, "Layout Definition JSON:")
    End Sub

    ''' <summary>
    ''' With AutoSize off and Dock Fill, the label fills its whole cell, so MiddleLeft centres the
    ''' caption vertically beside the input in the next column.
    ''' </summary>
    Private Shared Sub ConfigureFieldLabel(targetLabel As Label, captionText As String)
        targetLabel.AutoSize = False
        targetLabel.Dock = DockStyle.Fill
        targetLabel.Margin = New Padding(4)
        targetLabel.TextAlign = ContentAlignment.MiddleLeft
        targetLabel.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        targetLabel.Text = captionText
    End Sub

    Private Sub ConfigureEditorInputs()
        TextBoxTemplateName.Name = "TextBoxTemplateName"
        TextBoxTemplateName.Dock = DockStyle.Fill
        TextBoxTemplateName.Margin = New Padding(4, 9, 4, 9)
        TextBoxTemplateName.BorderStyle = BorderStyle.FixedSingle
        TextBoxTemplateName.MaxLength = 250

        ComboBoxPageProfile.Name = "ComboBoxPageProfile"
        ComboBoxPageProfile.Dock = DockStyle.Fill
        ComboBoxPageProfile.Margin = New Padding(4, 8, 4, 8)
        ' DropDownList allows only the listed items, so ReadAndValidateEditor receives one of
        ' these two strings, or Nothing when nothing is selected;
        ' ApplyStandardDimensionsForSelectedProfile compares against the same two literals.
        ComboBoxPageProfile.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxPageProfile.Items.AddRange(New Object() {"A4_Full", "A4_Half"})

        TextBoxLogicalWidthMm.Name = "TextBoxLogicalWidthMm"
        TextBoxLogicalWidthMm.Dock = DockStyle.Fill
        TextBoxLogicalWidthMm.Margin = New Padding(4, 9, 4, 9)
        TextBoxLogicalWidthMm.BorderStyle = BorderStyle.FixedSingle
        TextBoxLogicalWidthMm.MaxLength = 20
        TextBoxLogicalWidthMm.TextAlign = HorizontalAlignment.Right

        TextBoxLogicalHeightMm.Name = "TextBoxLogicalHeightMm"
        TextBoxLogicalHeightMm.Dock = DockStyle.Fill
        TextBoxLogicalHeightMm.Margin = New Padding(4, 9, 4, 9)
        TextBoxLogicalHeightMm.BorderStyle = BorderStyle.FixedSingle
        TextBoxLogicalHeightMm.MaxLength = 20
        TextBoxLogicalHeightMm.TextAlign = HorizontalAlignment.Right

        ComboBoxTemplateStatus.Name = "ComboBoxTemplateStatus"
        ComboBoxTemplateStatus.Dock = DockStyle.Fill
        ComboBoxTemplateStatus.Margin = New Padding(4, 8, 4, 8)
        ComboBoxTemplateStatus.DropDownStyle = ComboBoxStyle.DropDownList
        ' ResetEditor selects "Draft" from this list, and the chosen text is passed unchanged to
        ' the repository as the template status.
        ComboBoxTemplateStatus.Items.AddRange(New Object() {"Draft", "Ready", "Archived"})

        CheckBoxIsLocked.Name = "CheckBoxIsLocked"
        CheckBoxIsLocked.AutoSize = True
        ' Anchored left rather than docked, the check box keeps its own size and sits vertically
        ' centred at the left of its cell.
        CheckBoxIsLocked.Anchor = AnchorStyles.Left
        CheckBoxIsLocked.Margin = New Padding(8, 4, 4, 4)
        CheckBoxIsLocked.Font = New Font(Font.FontFamily, 10.0!, FontStyle.Regular)
        CheckBoxIsLocked.Text = "Mark this template as locked"

        TextBoxLayoutDefinitionJson.Name = "TextBoxLayoutDefinitionJson"
        TextBoxLayoutDefinitionJson.Dock = DockStyle.Fill
        TextBoxLayoutDefinitionJson.Margin = New Padding(4, 6, 4, 4)
        ' AcceptsReturn and AcceptsTab let Enter and Tab insert text into the JSON instead of
        ' moving focus or pressing a default button; with WordWrap off each JSON line stays on one
        ' row and scrolls horizontally.
        TextBoxLayoutDefinitionJson.Multiline = True
        TextBoxLayoutDefinitionJson.AcceptsReturn = True
        TextBoxLayoutDefinitionJson.AcceptsTab = True
        TextBoxLayoutDefinitionJson.ScrollBars = ScrollBars.Both
        TextBoxLayoutDefinitionJson.WordWrap = False
        TextBoxLayoutDefinitionJson.BorderStyle = BorderStyle.FixedSingle
        TextBoxLayoutDefinitionJson.Font = New Font("Consolas", 9.5!, FontStyle.Regular)
        ' "{}" is the same placeholder that ReadAndValidateEditor substitutes for an empty box and
        ' that ResetEditor restores.
        TextBoxLayoutDefinitionJson.Text = "{}"
    End Sub

    Private Sub AddEditorControlsToLayout()
        TableLayoutPanelEditor.Controls.Add(LabelTemplateNameCaption, 0, 0)
        TableLayoutPanelEditor.Controls.Add(TextBoxTemplateName, 1, 0)
        TableLayoutPanelEditor.Controls.Add(LabelPageProfileCaption, 2, 0)
        TableLayoutPanelEditor.Controls.Add(ComboBoxPageProfile, 3, 0)

        TableLayoutPanelEditor.Controls.Add(LabelLogicalWidthCaption, 0, 1)
        TableLayoutPanelEditor.Controls.Add(TextBoxLogicalWidthMm, 1, 1)
        TableLayoutPanelEditor.Controls.Add(LabelLogicalHeightCaption, 2, 1)
        TableLayoutPanelEditor.Controls.Add(TextBoxLogicalHeightMm, 3, 1)

        TableLayoutPanelEditor.Controls.Add(LabelTemplateStatusCaption, 0, 2)
        TableLayoutPanelEditor.Controls.Add(ComboBoxTemplateStatus, 1, 2)
        TableLayoutPanelEditor.Controls.Add(LabelIsLockedCaption, 2, 2)
        TableLayoutPanelEditor.Controls.Add(CheckBoxIsLocked, 3, 2)

        TableLayoutPanelEditor.Controls.Add(LabelLayoutJsonCaption, 0, 3)
        TableLayoutPanelEditor.Controls.Add(TextBoxLayoutDefinitionJson, 1, 3)
        ' The JSON box starts in column 1 and spans three columns, so it covers the whole width to
        ' the right of its caption.
        TableLayoutPanelEditor.SetColumnSpan(TextBoxLayoutDefinitionJson, 3)
    End Sub

    Private Sub ConfigureCommandButtons()
        FlowLayoutPanelCommands.Name = "FlowLayoutPanelCommands"
        FlowLayoutPanelCommands.Dock = DockStyle.Fill
        FlowLayoutPanelCommands.Margin = New Padding(0, 0, 0, 10)
        FlowLayoutPanelCommands.Padding = New Padding(0, 7, 0, 7)
        FlowLayoutPanelCommands.FlowDirection = FlowDirection.LeftToRight
        ' With wrapping off and AutoScroll on, the buttons stay on one line, and a horizontal
        ' scroll bar appears if the window is narrower than the row.
        FlowLayoutPanelCommands.WrapContents = False
        FlowLayoutPanelCommands.AutoScroll = True

        ConfigureCommandButton(ButtonAdd, "ButtonAdd", "Add", 120)
        ConfigureCommandButton(ButtonUpdate, "ButtonUpdate", "Update", 120)
        ConfigureCommandButton(ButtonDeactivate, "ButtonDeactivate", "Deactivate", 130)
        ConfigureCommandButton(ButtonClear, "ButtonClear", "Clear", 120)
        ConfigureCommandButton(ButtonClose, "ButtonClose", "Close", 120)

        ButtonAdd.BackColor = Color.Honeydew
        ButtonUpdate.BackColor = Color.AliceBlue
        ButtonDeactivate.BackColor = Color.MistyRose

        FlowLayoutPanelCommands.Controls.Add(ButtonAdd)
        FlowLayoutPanelCommands.Controls.Add(ButtonUpdate)
        FlowLayoutPanelCommands.Controls.Add(ButtonDeactivate)
        FlowLayoutPanelCommands.Controls.Add(ButtonClear)
        FlowLayoutPanelCommands.Controls.Add(ButtonClose)

        TableLayoutPanelMain.Controls.Add(FlowLayoutPanelCommands, 0, 2)
    End Sub

    Private Shared Sub ConfigureCommandButton(targetButton As Button, controlName As String, captionText As String, buttonWidth As Integer)
        targetButton.Name = controlName
        targetButton.AutoSize = False
        targetButton.Size = New Size(buttonWidth, 40)
        targetButton.Margin = New Padding(0, 0, 10, 0)
        targetButton.FlatStyle = FlatStyle.Standard
        targetButton.Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)
        targetButton.Text = captionText
        ' Visual-style back color is turned off so the BackColor values set after this call, such
        ' as Honeydew on Add, are actually drawn.
        targetButton.UseVisualStyleBackColor = False
    End Sub

    Private Sub ConfigureTemplateGrid()
        DataGridViewTemplates.Name = "DataGridViewTemplates"
        DataGridViewTemplates.Dock = DockStyle.Fill
        DataGridViewTemplates.Margin = New Padding(0)
        DataGridViewTemplates.BackgroundColor = SystemColors.Window
        DataGridViewTemplates.BorderStyle = BorderStyle.Fixed3D
        ' Only the columns defined in AddTemplateGridColumns appear; other properties of the
        ' record are not shown.
        DataGridViewTemplates.AutoGenerateColumns = False
        DataGridViewTemplates.AllowUserToAddRows = False
        DataGridViewTemplates.AllowUserToDeleteRows = False
        DataGridViewTemplates.AllowUserToResizeRows = False
        ' The grid is for viewing and selecting only; edits happen in the editor panel above it.
        DataGridViewTemplates.ReadOnly = True
        DataGridViewTemplates.MultiSelect = False
        ' Full-row selection with MultiSelect off keeps SelectedRows at zero or one row, which
        ' LoadSelectedTemplateFromGrid relies on when it reads SelectedRows(0).
        DataGridViewTemplates.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewTemplates.RowHeadersVisible = False
        DataGridViewTemplates.ColumnHeadersHeight = 40
        DataGridViewTemplates.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewTemplates.RowTemplate.Height = 32
        DataGridViewTemplates.EnableHeadersVisualStyles = False
        DataGridViewTemplates.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 9.5!, FontStyle.Bold)
        DataGridViewTemplates.ColumnHeadersDefaultCellStyle.BackColor = Color.Gainsboro
        DataGridViewTemplates.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 248, 248)

        AddTemplateGridColumns()

        ' The record type is given before the grid binds, so the columns find their properties
        ' while the list is still empty (Mono leaves bound cells blank otherwise).
        BindingSourceTemplates.DataSource = GetType(AnswerSheetTemplateRecord)
        DataGridViewTemplates.DataSource = BindingSourceTemplates
        TableLayoutPanelMain.Controls.Add(DataGridViewTemplates, 0, 3)
    End Sub

    ''' <summary>
    ''' Each DataPropertyName must equal a property name on AnswerSheetTemplateRecord for the column
    ''' to show a value.
    ''' </summary>
    Private Sub AddTemplateGridColumns()
        Dim templateIDColumn As DataGridViewTextBoxColumn = CreateGridTextColumn(
            columnName:="ColumnTemplateID",
            headerText:="ID",
            dataPropertyName:="TemplateID",
            columnWidth:=60)

        ' The ID column stays bound but hidden; the editor takes the ID from the record itself
        ' through DataBoundItem, not from this cell.
        templateIDColumn.Visible = False
        DataGridViewTemplates.Columns.Add(templateIDColumn)

        Dim templateNameColumn As DataGridViewTextBoxColumn = CreateGridTextColumn(
            columnName:="ColumnTemplateName",
            headerText:="Template Name",
            dataPropertyName:="TemplateName",
            columnWidth:=280)

        ' The name column absorbs any spare grid width but never shrinks below 250 pixels; the
        ' other columns keep their fixed widths.
        templateNameColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        templateNameColumn.MinimumWidth = 250
        DataGridViewTemplates.Columns.Add(templateNameColumn)

        DataGridViewTemplates.Columns.Add(CreateGridTextColumn("ColumnPageProfile", "Page Profile", "PageProfile", 125))
        DataGridViewTemplates.Columns.Add(CreateGridTextColumn("ColumnLogicalWidthMm", "Width (mm)", "LogicalWidthMm", 105))
        DataGridViewTemplates.Columns.Add(CreateGridTextColumn("ColumnLogicalHeightMm", "Height (mm)", "LogicalHeightMm", 105))
        DataGridViewTemplates.Columns.Add(CreateGridTextColumn("ColumnTemplateStatus", "Status", "TemplateStatus", 110))

        Dim isLockedColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "ColumnIsLocked",
            .HeaderText = "Locked",
            .DataPropertyName = "IsLocked",
            .Width = 85,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
        DataGridViewTemplates.Columns.Add(isLockedColumn)
    End Sub

    ''' <summary>
    ''' Builds a read-only text column bound to the named record property, with automatic header
    ''' sorting. Every text column in the grid comes from here, so they all share these settings.
    ''' </summary>
    Private Shared Function CreateGridTextColumn(columnName As String, headerText As String, dataPropertyName As String, columnWidth As Integer) As DataGridViewTextBoxColumn
        Dim gridColumn As New DataGridViewTextBoxColumn() With {
            .Name = columnName,
            .HeaderText = headerText,
            .DataPropertyName = dataPropertyName,
            .Width = columnWidth,
            .ReadOnly = True,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }

        Return gridColumn
    End Function

    Private Sub ConfigureFooter()
        TableLayoutPanelFooter.Name = "TableLayoutPanelFooter"
        TableLayoutPanelFooter.Dock = DockStyle.Fill
        TableLayoutPanelFooter.Margin = New Padding(0, 6, 0, 0)
        TableLayoutPanelFooter.ColumnCount = 2
        TableLayoutPanelFooter.RowCount = 1
        ' The footer gives 40 percent of its width to the template count on the left and 60
        ' percent to the status message on the right, which is cut with an ellipsis when too long.
        TableLayoutPanelFooter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0!))
        TableLayoutPanelFooter.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60.0!))
        TableLayoutPanelFooter.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

        LabelTemplateCount.Name = "LabelTemplateCount"
        LabelTemplateCount.Dock = DockStyle.Fill
        LabelTemplateCount.TextAlign = ContentAlignment.MiddleLeft
        LabelTemplateCount.Font = New Font(Font.FontFamily, 9.5!, FontStyle.Bold)
        LabelTemplateCount.Text = "Active templates: 0"

        LabelStatusMessage.Name = "LabelStatusMessage"
        LabelStatusMessage.Dock = DockStyle.Fill
        LabelStatusMessage.TextAlign = ContentAlignment.MiddleRight
        LabelStatusMessage.AutoEllipsis = True
        LabelStatusMessage.Text = "Ready."

        TableLayoutPanelFooter.Controls.Add(LabelTemplateCount, 0, 0)
        TableLayoutPanelFooter.Controls.Add(LabelStatusMessage, 1, 0)
        TableLayoutPanelMain.Controls.Add(TableLayoutPanelFooter, 0, 4)
    End Sub

    ''' <summary>
    ''' The handler methods carry no Handles clauses, so this method is the only place where
    ''' controls are linked to their event handlers.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler Load, AddressOf FormAnswerSheetTemplatesManager_Load
        AddHandler ComboBoxPageProfile.SelectedIndexChanged, AddressOf ComboBoxPageProfile_SelectedIndexChanged
        AddHandler ButtonAdd.Click, AddressOf ButtonAdd_Click
        AddHandler ButtonUpdate.Click, AddressOf ButtonUpdate_Click
        AddHandler ButtonDeactivate.Click, AddressOf ButtonDeactivate_Click
        AddHandler ButtonClear.Click, AddressOf ButtonClear_Click
        AddHandler ButtonClose.Click, AddressOf ButtonClose_Click
        AddHandler DataGridViewTemplates.SelectionChanged, AddressOf DataGridViewTemplates_SelectionChanged
        AddHandler DataGridViewTemplates.CellDoubleClick, AddressOf DataGridViewTemplates_CellDoubleClick
    End Sub

    ' -------------------------------------------------------------------------
    ' FORM EVENTS
    ' -------------------------------------------------------------------------
    Private Sub FormAnswerSheetTemplatesManager_Load(sender As Object, e As EventArgs)
        ' The list is bound first, and ResetEditor then clears any selection the binding left and
        ' sets default field values. If either step throws, Add, Update and Deactivate are
        ' disabled and the error appears both in the footer and in a dialog, leaving the form
        ' open.
        Try
            LoadActiveTemplates()
            ResetEditor()
            SetStatusMessage("Ready.")
        Catch ex As Exception
            ButtonAdd.Enabled = False
            ButtonUpdate.Enabled = False
            ButtonDeactivate.Enabled = False
            SetStatusMessage(ex.Message, True)
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces _activeTemplates with a fresh list from the repository and rebinds. Every
    ''' successful Add, Update and Deactivate calls this, so the grid shows the stored state rather
    ''' than a locally patched copy.
    ''' </summary>
    Private Sub LoadActiveTemplates()
        _activeTemplates = AnswerSheetTemplateRepository.GetActiveTemplates()
        BindActiveTemplates()
    End Sub

    ''' <summary>
    ''' Rebinds the grid with _isLoadingData raised. The Finally resets the flag even if binding
    ''' throws, so later user selections are not ignored.
    ''' </summary>
    Private Sub BindActiveTemplates()
        _isLoadingData = True

        Try
            ' Clearing the source first means the next line always assigns a new data source, even
            ' if the same list instance is passed again.
            BindingSourceTemplates.DataSource = Nothing
            BindingSourceTemplates.DataSource = _activeTemplates
            ' Binding can leave a row selected. Clearing it means no template appears chosen until
            ' the user picks one, which matches the ResetEditor that follows in each caller.
            DataGridViewTemplates.ClearSelection()
            ' The count reflects the list just bound; for example, three active templates give
            ' "Active templates: 3".
            LabelTemplateCount.Text = $"Active templates: {_activeTemplates.Count}"
        Finally
            _isLoadingData = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs only for user-driven changes. When code sets the profile during ResetEditor or
    ''' PopulateEditorFromTemplate, the flag makes this return so the loaded dimensions are not
    ''' replaced.
    ''' </summary>
    Private Sub ComboBoxPageProfile_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isLoadingEditor Then
            Return
        End If

        ApplyStandardDimensionsForSelectedProfile()
    End Sub

    ''' <summary>
    ''' Selecting A4_Full fills in 210 x 297 mm and A4_Half fills in 210 x 148.5 mm; any other
    ''' value, including Nothing, leaves the width and height boxes as they are.
    ''' </summary>
    Private Sub ApplyStandardDimensionsForSelectedProfile()
        Dim selectedProfileText As String = TryCast(ComboBoxPageProfile.SelectedItem, String)

        If String.Equals(selectedProfileText, "A4_Full", StringComparison.Ordinal) Then
            SetDimensionText(210.0, 297.0)
        ElseIf String.Equals(selectedProfileText, "A4_Half", StringComparison.Ordinal) Then
            SetDimensionText(210.0, 148.5)
        End If
    End Sub

    ''' <summary>
    ''' Formats with up to three decimals and no trailing zeros in the current culture. For example,
    ''' 210.0 becomes "210" and 148.5 becomes "148.5", or "148,5" where the culture uses a comma,
    ''' which ParsePositiveDimension reads back by trying the same culture first.
    ''' </summary>
    Private Sub SetDimensionText(widthMm As Double, heightMm As Double)
        TextBoxLogicalWidthMm.Text = widthMm.ToString("0.###", CultureInfo.CurrentCulture)
        TextBoxLogicalHeightMm.Text = heightMm.ToString("0.###", CultureInfo.CurrentCulture)
    End Sub

    ' -------------------------------------------------------------------------
    ' COMMAND ACTIONS
    ' -------------------------------------------------------------------------
    Private Sub ButtonAdd_Click(sender As Object, e As EventArgs)
        ' Validation throws before the repository is called, so a bad field never reaches storage,
        ' and the catch reports both validation and repository errors. On success the list is
        ' reloaded and the editor reset, so _selectedTemplateID returns to 0 and the new ID
        ' appears only in the status text.
        Try
            Dim editorValues As TemplateEditorValues = ReadAndValidateEditor()
            Dim newTemplateID As Integer = AnswerSheetTemplateRepository.AddTemplate(
                editorValues.TemplateName,
                editorValues.PageProfile,
                editorValues.LogicalWidthMm,
                editorValues.LogicalHeightMm,
                editorValues.LayoutDefinitionJson,
                editorValues.TemplateStatus,
                editorValues.IsLocked)

            LoadActiveTemplates()
            ResetEditor()
            SetStatusMessage($"Template added successfully. ID: {newTemplateID}")
        Catch ex As Exception
            SetStatusMessage(ex.Message, True)
            ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub ButtonUpdate_Click(sender As Object, e As EventArgs)
        ' Zero means the editor holds no stored template, as after a reset or Clear. The button is
        ' disabled then, and this check stops any update that gets through without calling the
        ' repository.
        If _selectedTemplateID <= 0 Then
            SetStatusMessage("Select a template before updating.", True)
            Return
        End If

        Try
            ' The ID sent is the one captured when the row was selected, not anything in the
            ' editor fields, so renaming a template in the editor still updates the same record.
            Dim editorValues As TemplateEditorValues = ReadAndValidateEditor()
            AnswerSheetTemplateRepository.UpdateTemplate(
                _selectedTemplateID,
                editorValues.TemplateName,
                editorValues.PageProfile,
                editorValues.LogicalWidthMm,
                editorValues.LogicalHeightMm,
                editorValues.LayoutDefinitionJson,
                editorValues.TemplateStatus,
                editorValues.IsLocked)

            LoadActiveTemplates()
            ResetEditor()
            SetStatusMessage("Template updated successfully.")
        Catch ex As Exception
            SetStatusMessage(ex.Message, True)
            ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub ButtonDeactivate_Click(sender As Object, e As EventArgs)
        If _selectedTemplateID <= 0 Then
            SetStatusMessage("Select a template before deactivating.", True)
            Return
        End If

        ' The dialog shows the name as it currently reads in the editor, which may differ from the
        ' stored name if the user has typed since selecting the row.
        Dim templateName As String = TextBoxTemplateName.Text.Trim()

        ' Button2 (No) is the default, so pressing Enter dismisses the dialog without
        ' deactivating.
        Dim confirmation As DialogResult = MessageBox.Show(
            Me,
            OMRMessageBoxText.F(
                "M003",
                "Deactivate the template '{0}'?\n\nThe template record will remain in the database.",
                templateName),
            OMRMessageBoxText.T(
                "M004",
                "Confirm Deactivation"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2)

        ' Any answer other than Yes returns without touching the template or the editor.
        If confirmation <> DialogResult.Yes Then
            Return
        End If

        Try
            ' Reloading afterwards refreshes the grid and count from the repository, and
            ' ResetEditor sets the ID back to 0, so the deactivated record cannot be updated or
            ' deactivated again from leftover editor contents.
            AnswerSheetTemplateRepository.DeactivateTemplate(_selectedTemplateID)
            LoadActiveTemplates()
            ResetEditor()
            SetStatusMessage("Template deactivated successfully.")
        Catch ex As Exception
            SetStatusMessage(ex.Message, True)
            ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub ButtonClear_Click(sender As Object, e As EventArgs)
        ' Resets fields to their defaults and the selected ID to 0 without reloading from the
        ' repository.
        ResetEditor()
        SetStatusMessage("Editor cleared.")
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ' -------------------------------------------------------------------------
    ' GRID AND EDITOR SYNCHRONIZATION
    ' -------------------------------------------------------------------------
    Private Sub DataGridViewTemplates_SelectionChanged(sender As Object, e As EventArgs)
        ' Ignored while BindActiveTemplates rebinds. The ClearSelection in ResetEditor does reach
        ' this handler, but with no selected rows LoadSelectedTemplateFromGrid returns at once.
        If _isLoadingData Then
            Return
        End If

        LoadSelectedTemplateFromGrid()
    End Sub

    Private Sub DataGridViewTemplates_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A row index below zero is the column header row, so double-clicking a header does
        ' nothing here.
        If e.RowIndex < 0 Then
            Return
        End If

        ' Reloading the row discards any unsaved editor changes to it before focus moves to the
        ' name box.
        LoadSelectedTemplateFromGrid()
        TextBoxTemplateName.Focus()
    End Sub

    Private Sub LoadSelectedTemplateFromGrid()
        ' No row is selected after ClearSelection; the editor then keeps its current contents.
        If DataGridViewTemplates.SelectedRows.Count = 0 Then
            Return
        End If

        ' DataBoundItem is the AnswerSheetTemplateRecord from _activeTemplates behind the row; if
        ' the row holds anything else, the cast yields Nothing and the editor is left unchanged.
        Dim selectedTemplate As AnswerSheetTemplateRecord = TryCast(DataGridViewTemplates.SelectedRows(0).DataBoundItem, AnswerSheetTemplateRecord)

        If selectedTemplate Is Nothing Then
            Return
        End If

        PopulateEditorFromTemplate(selectedTemplate)
    End Sub

    ''' <summary>
    ''' Copies every field of the record into the editor under _isLoadingEditor, then enables Update
    ''' and Deactivate because the ID is now set. Numbers use the same format as SetDimensionText;
    ''' for example, a width of 210.25 shows as "210.25" and 99.12345 as "99.123".
    ''' </summary>
    Private Sub PopulateEditorFromTemplate(template As AnswerSheetTemplateRecord)
        _isLoadingEditor = True

        Try
            _selectedTemplateID = template.TemplateID
            TextBoxTemplateName.Text = template.TemplateName
            ' Setting the profile here would normally trigger the standard dimensions. The flag
            ' suppresses that, and the record's own width and height are written on the next
            ' lines.
            ComboBoxPageProfile.SelectedItem = template.PageProfile
            TextBoxLogicalWidthMm.Text = template.LogicalWidthMm.ToString("0.###", CultureInfo.CurrentCulture)
            TextBoxLogicalHeightMm.Text = template.LogicalHeightMm.ToString("0.###", CultureInfo.CurrentCulture)
            ComboBoxTemplateStatus.SelectedItem = template.TemplateStatus
            CheckBoxIsLocked.Checked = template.IsLocked
            TextBoxLayoutDefinitionJson.Text = template.LayoutDefinitionJson
        Finally
            ' The Finally clears the flag even if a property throws, so later user changes of the
            ' profile still apply standard dimensions.
            _isLoadingEditor = False
        End Try

        UpdateActionAvailability()
        SetStatusMessage($"Selected template ID: {template.TemplateID}")
    End Sub

    ' -------------------------------------------------------------------------
    ' VALIDATION AND EDITOR STATE
    ' -------------------------------------------------------------------------
    Private Function ReadAndValidateEditor() As TemplateEditorValues
        ' Reads the editor into a TemplateEditorValues object, checking fields from top to bottom.
        ' The first invalid field gets focus and raises an ArgumentException whose message the
        ' calling button handler shows, so no partly filled object is ever returned.
        Dim templateName As String = TextBoxTemplateName.Text.Trim()

        ' Trimming first means a name of only spaces counts as empty and is rejected; accepted
        ' names are passed on without surrounding spaces.
        If templateName.Length = 0 Then
            TextBoxTemplateName.Focus()
            Throw New ArgumentException("Template name is required.")
        End If

        Dim pageProfile As String = TryCast(ComboBoxPageProfile.SelectedItem, String)

        If String.IsNullOrWhiteSpace(pageProfile) Then
            ComboBoxPageProfile.Focus()
            Throw New ArgumentException("Page profile is required.")
        End If

        ' Width is checked before height, so when both are bad only the width error is reported
        ' and focused.
        Dim logicalWidthMm As Double = ParsePositiveDimension(TextBoxLogicalWidthMm, "Logical width")
        Dim logicalHeightMm As Double = ParsePositiveDimension(TextBoxLogicalHeightMm, "Logical height")

        Dim templateStatus As String = TryCast(ComboBoxTemplateStatus.SelectedItem, String)

        If String.IsNullOrWhiteSpace(templateStatus) Then
            ComboBoxTemplateStatus.Focus()
            Throw New ArgumentException("Template status is required.")
        End If

        ' An empty or whitespace-only JSON box is saved as "{}"; other text is passed on trimmed.
        Dim layoutDefinitionJson As String = TextBoxLayoutDefinitionJson.Text.Trim()

        If layoutDefinitionJson.Length = 0 Then
            layoutDefinitionJson = "{}"
        End If

        Return New TemplateEditorValues() With {
            .TemplateName = templateName,
            .PageProfile = pageProfile,
            .LogicalWidthMm = logicalWidthMm,
            .LogicalHeightMm = logicalHeightMm,
            .LayoutDefinitionJson = layoutDefinitionJson,
            .TemplateStatus = templateStatus,
            .IsLocked = CheckBoxIsLocked.Checked
        }
    End Function

    ''' <summary>
    ''' Tries the current culture first and the invariant culture second, so both local and
    ''' dot-decimal input are accepted. For example, under a comma-decimal culture "148,5" parses on
    ''' the first try, while "148.5" fails there because Float does not allow group separators, then
    ''' parses as 148.5 on the invariant try.
    ''' </summary>
    Private Shared Function ParsePositiveDimension(sourceTextBox As TextBox, fieldDisplayName As String) As Double
        Dim rawText As String = sourceTextBox.Text.Trim()
        Dim value As Double

        Dim parsed As Boolean = Double.TryParse(rawText, NumberStyles.Float, CultureInfo.CurrentCulture, value)

        If Not parsed Then
            parsed = Double.TryParse(rawText, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End If

        ' TryParse can succeed on NaN and infinity symbols or on negative numbers, so these are
        ' rejected along with zero; "-5" and "0" both fail here. Focusing and selecting all leaves
        ' the bad text ready to retype.
        If Not parsed OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value <= 0.0 Then
            sourceTextBox.Focus()
            sourceTextBox.SelectAll()
            Throw New ArgumentException($"{fieldDisplayName} must be a number greater than zero.")
        End If

        Return value
    End Function

    ''' <summary>
    ''' Returns the editor to a new-template state: no selected ID, A4_Full at 210 x 297 mm, Draft,
    ''' locked and "{}". Field writes happen under _isLoadingEditor; the grid selection is cleared
    ''' afterwards, outside the flag, which is harmless because no row stays selected.
    ''' </summary>
    Private Sub ResetEditor()
        _isLoadingEditor = True

        Try
            _selectedTemplateID = 0
            TextBoxTemplateName.Clear()
            ComboBoxPageProfile.SelectedItem = "A4_Full"
            SetDimensionText(210.0, 297.0)
            ComboBoxTemplateStatus.SelectedItem = "Draft"
            ' New templates start locked; the box must be unticked to save one unlocked.
            CheckBoxIsLocked.Checked = True
            TextBoxLayoutDefinitionJson.Text = "{}"
        Finally
            _isLoadingEditor = False
        End Try

        DataGridViewTemplates.ClearSelection()
        ' With the ID now 0, this leaves Add as the only enabled data command.
        UpdateActionAvailability()
        TextBoxTemplateName.Focus()
    End Sub

    ''' <summary>
    ''' Add is always available, while Update and Deactivate need a stored template loaded, meaning
    ''' _selectedTemplateID is greater than zero.
    ''' </summary>
    Private Sub UpdateActionAvailability()
        ButtonAdd.Enabled = True
        ButtonUpdate.Enabled = _selectedTemplateID > 0
        ButtonDeactivate.Enabled = _selectedTemplateID > 0
    End Sub

    ''' <summary>
    ''' Errors show in maroon and other messages in dark green. The colour is set on every call, so
    ''' a success message after an error does not stay maroon.
    ''' </summary>
    Private Sub SetStatusMessage(messageText As String, Optional isError As Boolean = False)
        LabelStatusMessage.Text = messageText

        If isError Then
            LabelStatusMessage.ForeColor = Color.Maroon
        Else
            LabelStatusMessage.ForeColor = Color.DarkGreen
        End If
    End Sub

    ''' <summary>
    ''' Shows the full exception message in a modal error dialog owned by this form. Every caller
    ''' first passes the same message to SetStatusMessage, so it also stays in the footer.
    ''' </summary>
    Private Sub ShowErrorMessage(shownException As Exception)
        MessageBox.Show(
            Me,
            shownException.Message,
            OMRMessageBoxText.T(
                "M005",
                "Answer Sheet Template Management"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

    ' -------------------------------------------------------------------------
    ' NESTED TYPES
    ' -------------------------------------------------------------------------
    Private NotInheritable Class TemplateEditorValues
        ''' <summary>
        ''' Carries one validated snapshot of the editor from ReadAndValidateEditor to the
        ''' repository call. ReadAndValidateEditor sets every property, so these initial values
        ''' apply only to an instance built some other way.
        ''' </summary>
        Public Property TemplateName As String = String.Empty
        Public Property PageProfile As String = String.Empty
        ''' <summary>
        ''' When produced by ReadAndValidateEditor, width and height are finite millimetre values
        ''' greater than zero.
        ''' </summary>
        Public Property LogicalWidthMm As Double
        Public Property LogicalHeightMm As Double
        Public Property LayoutDefinitionJson As String = "{}"
        Public Property TemplateStatus As String = "Draft"
        Public Property IsLocked As Boolean
    End Class
End Class
