' Provides a dialog for designing OMR bubble grid presets: one preset is edited across four tabs
' with a scaled live preview, saved or deleted through the preset store, and returned as a
' validated clone through RequestedPreset. The presets sit in _presets, reloaded from the store
' after each successful save or delete. Style values come from a shared style copied onto General
' presets and auto-saved on change, or from the preset itself when it is Custom or an existing
' grid is edited. Handlers rebuild a preset from the controls on demand, so _loadingPreset must be
' set while code fills controls.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO

Public NotInheritable Class FormBubbleGridPresetDesigner

    ''' <summary>
    ''' Initial client size in pixels; the constructor also sets a smaller MinimumSize of 680 by
    ''' 420, so the sizable window can shrink only that far.
    ''' </summary>
    Private Const WindowWidth As Integer = 728
    Private Const WindowHeight As Integer = 448

    ''' <summary>
    ''' The working list behind the navigation arrows. The reference itself never changes: save and
    ''' delete clear and refill it from the store, and LoadDetachedPresetIntoEditor briefly appends
    ''' to it, so any index held across those calls must be checked against Count again.
    ''' </summary>
    Private ReadOnly _presets As List(Of OMRBubbleGridPreset)
    ''' <summary>
    ''' Index into _presets of the preset shown in the editor. LoadPresetIntoEditor clamps it into
    ''' the list bounds; after a delete it becomes -1 if the reloaded list is empty.
    ''' </summary>
    Private _currentPresetIndex As Integer
    ''' <summary>
    ''' True when the preset store reported a saved file. While false, the loaded list is not
    ''' treated as saved: the arrows and delete are disabled, the position label shows 'Not saved',
    ''' and the first save replaces the whole list with the edited preset.
    ''' </summary>
    Private _hasSavedPresetFile As Boolean
    ''' <summary>
    ''' Editor copies of the four style colors. No control holds these values, so
    ''' LoadStyleValuesIntoEditor and the color buttons write them, and BuildPresetFromEditor and
    ''' BuildSharedStyleFromEditor read them back.
    ''' </summary>
    Private _bubbleFillColor As Color = Color.White
    Private _bubbleBorderColor As Color = Color.Black
    Private _rowTextColor As Color = Color.Black
    Private _columnTextColor As Color = Color.Black
    ''' <summary>
    ''' The frame color belongs to the preset, not to the shared style, so only LoadPresetIntoEditor
    ''' and the frame color button change it.
    ''' </summary>
    Private _frameColor As Color = Color.FromArgb(120, 120, 120)
    ''' <summary>
    ''' Shared style that is copied onto General-scope presets. It starts from the style store, is
    ''' replaced whenever General style values change or are saved, and is no longer Nothing once
    ''' LoadSharedStyleIntoEditor has run.
    ''' </summary>
    Private _sharedStyle As OMRBubbleSharedStyle
    ''' <summary>
    ''' Re-entrancy guard: while True the change handlers return at once, so filling controls from a
    ''' preset or rebuilding the ranges grid triggers no status messages, no shared-style auto-saves
    ''' and no repeated repaints.
    ''' </summary>
    Private _loadingPreset As Boolean
    ''' <summary>
    ''' Set only by the editing constructor. It makes style values come from the edited preset
    ''' whatever its scope, disables navigation and delete, and keeps control changes from
    ''' auto-saving the shared style.
    ''' </summary>
    Private _editingExistingBubbleGrid As Boolean
    ''' <summary>
    ''' Result for the caller: a clone of the validated preset, set only by DrawOnPage_Click just
    ''' before the dialog closes with OK; it stays Nothing if the dialog is closed any other way.
    ''' </summary>
    Private _requestedPreset As OMRBubbleGridPreset

    ''' <summary>
    ''' Looks up a localized string under a key prefixed with the form name, passing the trimmed
    ''' English text as fallback, then restores any leading or trailing space from the fallback. For
    ''' example Loc("Saved", "Saved ") requests 'Saved' and returns the result followed by a space,
    ''' so pieces joined with &amp; keep their separators whatever the translation holds.
    ''' </summary>
    Private Shared Function Loc(key As String, englishFallback As String) As String
        Dim translatedText As String = OMRLanguageBridge.T("FormBubbleGridPresetDesigner." & key, englishFallback.Trim())
        If englishFallback.StartsWith(" ", StringComparison.Ordinal) Then
            translatedText = " " & translatedText
        End If
        If englishFallback.EndsWith(" ", StringComparison.Ordinal) Then
            translatedText &= " "
        End If
        Return translatedText
    End Function

    ''' <summary>
    ''' Read by the caller after the dialog returns OK; it holds a separate clone, so later changes
    ''' in this form do not reach it.
    ''' </summary>
    Public ReadOnly Property RequestedPreset As OMRBubbleGridPreset
        Get
            Return _requestedPreset
        End Get
    End Property

    ''' <summary>
    ''' Builds the controls, loads presets and the shared style, and shows the first preset. Order
    ''' matters: the controls must exist before any load writes to them, the shared style is loaded
    ''' with the first preset as input and pushed onto General presets, and only then is the first
    ''' preset copied into the editor, so it already carries the shared values.
    ''' </summary>
    Public Sub New()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Font = New Font("Segoe UI", 8.25F, FontStyle.Regular)
        Text = Loc("BubbleGridWizard", "Bubble Grid Wizard")
        StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        MinimumSize = New Size(680, 420)
        ClientSize = New Size(WindowWidth, WindowHeight)
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False

        ' Both store calls run before the controls are filled; _hasSavedPresetFile then governs
        ' navigation and saving until a save or delete updates it.
        _hasSavedPresetFile = OMRBubbleGridPresetStore.HasSavedPresetFile()
        _presets = OMRBubbleGridPresetStore.LoadPresets()
        _currentPresetIndex = 0

        ' Building and populating the controls assigns values and selections that would raise
        ' change events; the flag keeps handlers inert, and Finally clears it even if construction
        ' fails part way.
        _loadingPreset = True
        Try
            BuildUserInterface()
            PopulateComboBoxes()
        Finally
            _loadingPreset = False
        End Try

        ' firstPreset stays Nothing when the store returned no presets, and that Nothing is what
        ' LoadStyle receives.
        Dim firstPreset As OMRBubbleGridPreset = Nothing
        If _presets.Count > 0 Then
            firstPreset = _presets(0)
        End If
        _sharedStyle = OMRBubbleSharedStyleStore.LoadStyle(firstPreset)
        ApplySharedStyleToPresetCollection()
        LoadSharedStyleIntoEditor()
        LoadPresetIntoEditor(_currentPresetIndex)
    End Sub

    ''' <summary>
    ''' Opens the form to edit one grid already on the page. Visual Basic requires the chained
    ''' Me.New call to come first, so the saved presets are still loaded even though only the given
    ''' preset is edited; that preset is then shown as a detached copy and the main button
    ''' relabelled.
    ''' </summary>
    Public Sub New(existingPreset As OMRBubbleGridPreset)
        Me.New()
        ' Because the null check can only follow the chained constructor, a Nothing argument
        ' throws after the form and its controls already exist.
        If existingPreset Is Nothing Then
            Throw New ArgumentNullException("existingPreset")
        End If
        _editingExistingBubbleGrid = True
        Text = Loc("EditBubbleGrid", "Edit Bubble Grid")
        ButtonDrawOnPage.Text = Loc("ApplyChanges", "Apply Changes")
        ' The editing flag is set before this load, so LoadPresetIntoEditor takes style values
        ' from this preset rather than from the shared style, whatever its scope.
        LoadDetachedPresetIntoEditor(existingPreset)
        LabelStatus.Text = Loc("EditThePropertiesThenClickApplyChanges", "Edit the properties, then click Apply Changes.")
    End Sub

    ''' <summary>
    ''' Lays out a two-column root table: settings on the left and preview on the right, sharing the
    ''' width equally, and a fixed 46-pixel bottom row spanning both columns for the action buttons.
    ''' </summary>
    Private Sub BuildUserInterface()
        Dim rootLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(10),
            .BackColor = Color.FromArgb(245, 247, 249)
        }
        With rootLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        End With

        ' BuildSettingsPanel configures the editor controls and wires their handlers, and
        ' BuildPreviewPanel hooks the Paint handler; both run before the constructor loads any
        ' preset into the controls.
        Dim settingsPanel As Panel = BuildSettingsPanel()
        Dim previewPanel As Panel = BuildPreviewPanel()

        rootLayout.Controls.Add(settingsPanel, 0, 0)
        rootLayout.Controls.Add(previewPanel, 1, 0)
        Dim bottomPanel As Panel = BuildBottomPanel()
        rootLayout.Controls.Add(bottomPanel, 0, 1)
        rootLayout.SetColumnSpan(bottomPanel, 2)
        Controls.Add(rootLayout)
    End Sub

    ''' <summary>
    ''' Configures every editor control (ranges, defaults, combo items, tooltips), places them on
    ''' four tabs, and attaches change handlers only at the end, so the defaults set here reach no
    ''' handler at all.
    ''' </summary>
    Private Function BuildSettingsPanel() As Panel
        Dim panel As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8),
            .Margin = New Padding(0, 0, 6, 0),
            .BackColor = Color.White
        }

        Dim titleLabel As New Label With {
            .Text = Loc("BubbleGridSettings", "Bubble Grid Settings"),
            .Dock = DockStyle.Top,
            .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 45, 50),
            .TextAlign = ContentAlignment.MiddleRight,
            .Height = 30
        }

        Dim tabControl As New TabControl With {
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Regular),
            .Padding = New Point(10, 4)
        }

        ConfigureEditorControl(TextBoxPresetName)
        ' Each numeric editor gets its own range: bubbles per question run 1 to 30 with default 5,
        ' and question columns 1 to 10, the same ten-column cap ResizeQuestionRangesGrid applies.
        ConfigureNumericEditor(NumericRows, 1D, 1000D, 10D, 0, 1D)
        ConfigureNumericEditor(NumericColumns, 1D, 30D, 5D, 0, 1D)
        ConfigureComboEditor(ComboQuestionScore)
        ' Score items are boxed Decimal values, which SelectQuestionScoreInCombo and
        ' GetSelectedQuestionScore convert back with CDec; a score missing from this list is
        ' appended when a preset needs it.
        For Each scoreValue As Decimal In {0D, 0.25D, 0.5D, 0.75D, 1D, 1.5D, 2D, 2.5D, 3D, 4D, 5D, 10D, 20D, 25D, 50D, 100D}
            ComboQuestionScore.Items.Add(scoreValue)
        Next
        ' Score 1 is the default until LoadPresetIntoEditor selects the preset's own score.
        SelectQuestionScoreInCombo(1D)
        ConfigureNumericEditor(NumericQuestionColumns, 1D, 10D, 1D, 0, 1D)
        ' The column gap has two decimal places and a 0.5 step, so the spinner moves through 5.00,
        ' 5.50, 6.00 and so on.
        ConfigureNumericEditor(NumericQuestionColumnGap, 0D, 30D, 5D, 2, 0.5D)
        ConfigureComboEditor(ComboFlowDirection)
        ConfigureComboEditor(ComboHorizontalDirection)
        ConfigureComboEditor(ComboVerticalDirection)
        ConfigureComboEditor(ComboRowLabelSource)
        ConfigureComboEditor(ComboRowLabelStyle)
        ConfigureComboEditor(ComboRowLabelPosition)
        ConfigureComboEditor(ComboColumnLabelNumberingType)
        ConfigureComboEditor(ComboColumnLabelPlacement)
        ConfigureComboEditor(ComboLabelFontFamily)
        ConfigureComboEditor(ComboFrameStyle)

        RadioAnswerHorizontal.Text = Loc("Horizontal", "Horizontal")
        RadioAnswerHorizontal.AutoSize = True
        RadioAnswerHorizontal.Checked = False
        RadioAnswerHorizontal.Cursor = Cursors.Hand
        RadioAnswerHorizontal.Margin = New Padding(8, 2, 2, 0)

        RadioAnswerVertical.Text = Loc("Vertical", "Vertical")
        RadioAnswerVertical.AutoSize = True
        RadioAnswerVertical.Checked = True
        RadioAnswerVertical.Cursor = Cursors.Hand
        RadioAnswerVertical.Margin = New Padding(8, 2, 2, 0)

        WizardToolTip.SetToolTip(
            RadioAnswerHorizontal,
            Loc("RotateTheEntireQuestionColumnQuestionsRunHorizontallyAndAnsw", "Rotate the entire question column: questions run horizontally and answers vertically.")
        )
        WizardToolTip.SetToolTip(
            RadioAnswerVertical,
            Loc("DefaultQuestionsRunTopToBottomWithHorizontalAnswerChoices", "Default: questions run top to bottom, with horizontal answer choices.")
        )
        ConfigureEditorControl(TextBoxRowCustom)
        ConfigureEditorControl(TextBoxColumnCustom)
        ' The sequence start accepts negative and large values because it seeds bubble label
        ' numbering; whether it is editable depends on placement and numbering type, as
        ' UpdateConditionalEditorState decides.
        ConfigureNumericEditor(NumericColumnLabelStartValue, -999999D, 999999D, 1D, 0, 1D)

        ' The control limits the diameter to 4 to 15 mm; values loaded from a style also pass
        ' through ClampBubbleDiameterMm before ClampDecimalToControl.
        ConfigureNumericEditor(NumericBubbleDiameter, 4D, 15.0D, 4.0D, 2, 1.0D)
        ConfigureComboEditor(ComboBubbleBorderThickness)
        ' The border combo offers fixed steps within the 0.6 to 1.6 mm range of
        ' NumericBorderThickness configured below; picking an item writes that numeric control,
        ' which is what the style reads.
        PopulateBubbleCalibrationCombos()
        WizardToolTip.SetToolTip(NumericBubbleDiameter, Loc("ChooseBubbleDiameterFrom4To15MmTheDefaultIs4Mm", "Choose bubble diameter from 4 to 15 mm. The default is 4 mm."))
        WizardToolTip.SetToolTip(ComboBubbleBorderThickness, Loc("ChooseABubbleBorderThicknessForTesting", "Choose a bubble border thickness for testing."))
        ConfigureNumericEditor(NumericLabelFontSize, 4D, 18D, 8.0D, 1, 0.5D)
        ConfigureEditorControl(CheckBoxLabelBold)
        CheckBoxLabelBold.Text = Loc("Bold", "Bold")
        CheckBoxLabelBold.TextAlign = ContentAlignment.MiddleLeft
        CheckBoxLabelBold.CheckAlign = ContentAlignment.MiddleLeft
        CheckBoxLabelBold.AutoSize = False
        ConfigureNumericEditor(NumericHorizontalGap, 0D, 20D, 2.8D, 2, 0.1D)
        ConfigureNumericEditor(NumericVerticalGap, 0D, 20D, 2.3D, 2, 0.1D)
        ConfigureNumericEditor(NumericBorderThickness, 0.6D, 1.6D, 0.6D, 2, 0.05D)
        ConfigureNumericEditor(NumericFrameWidth, 0.1D, 2.0D, 0.25D, 2, 0.05D)
        ConfigureAutoInsideTextSizeLabel()
        ConfigureQuestionRangesGrid()

        tabControl.TabPages.Add(BuildLayoutTab())
        tabControl.TabPages.Add(BuildLabelsTab())
        tabControl.TabPages.Add(BuildSharedStyleTab())
        tabControl.TabPages.Add(BuildQuestionColumnsTab())

        ' Handlers are attached after all defaults are set. Layout and label controls go to
        ' EditorValueChanged, which only marks the preset modified; style controls go to
        ' SharedStyleValueChanged, which may auto-save the shared style. NumericRows gets no
        ' handler, as its value is derived from the question ranges.
        AddHandler NumericColumns.ValueChanged, AddressOf EditorValueChanged
        AddHandler ComboQuestionScore.SelectedIndexChanged, AddressOf EditorValueChanged
        ' Changing the question column count must first rebuild the ranges grid, so it has its own
        ' handler that ends in EditorValueChanged.
        AddHandler NumericQuestionColumns.ValueChanged, AddressOf QuestionColumnCount_ValueChanged
        AddHandler NumericQuestionColumnGap.ValueChanged, AddressOf EditorValueChanged
        AddHandler ComboFlowDirection.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler ComboHorizontalDirection.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler ComboVerticalDirection.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler RadioAnswerHorizontal.CheckedChanged, AddressOf AnswerOrientation_CheckedChanged
        AddHandler RadioAnswerVertical.CheckedChanged, AddressOf AnswerOrientation_CheckedChanged
        AddHandler ComboRowLabelSource.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler ComboRowLabelStyle.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler TextBoxRowCustom.TextChanged, AddressOf EditorValueChanged
        AddHandler ComboColumnLabelNumberingType.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler NumericColumnLabelStartValue.ValueChanged, AddressOf EditorValueChanged
        AddHandler TextBoxColumnCustom.TextChanged, AddressOf EditorValueChanged
        AddHandler ComboFrameStyle.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler NumericFrameWidth.ValueChanged, AddressOf EditorValueChanged
        ' CellValueChanged marks edits, while CellEndEdit also converts typed text to Integer once
        ' editing finishes.
        AddHandler GridQuestionRanges.CellValueChanged, AddressOf QuestionRangesGrid_ValueChanged
        AddHandler GridQuestionRanges.CellEndEdit, AddressOf QuestionRangesGrid_CellEndEdit
        AddHandler ButtonMakeRangesSequential.Click, AddressOf MakeRangesSequential_Click
        AddHandler TextBoxPresetName.TextChanged, AddressOf EditorValueChanged
        AddHandler RadioStyleGeneral.CheckedChanged, AddressOf StyleScope_CheckedChanged
        AddHandler RadioStyleCustom.CheckedChanged, AddressOf StyleScope_CheckedChanged
        AddHandler ComboLabelFontFamily.SelectedIndexChanged, AddressOf SharedStyleValueChanged
        AddHandler NumericLabelFontSize.ValueChanged, AddressOf SharedStyleValueChanged
        AddHandler CheckBoxLabelBold.CheckedChanged, AddressOf SharedStyleValueChanged
        AddHandler NumericBubbleDiameter.ValueChanged, AddressOf SharedStyleValueChanged
        AddHandler NumericBorderThickness.ValueChanged, AddressOf SharedStyleValueChanged
        ' The border combo is not read as a style value itself: its handler copies the chosen
        ' value into NumericBorderThickness, whose ValueChanged then runs SharedStyleValueChanged.
        AddHandler ComboBubbleBorderThickness.SelectedIndexChanged, AddressOf BubbleCalibrationCombo_SelectedIndexChanged
        AddHandler NumericHorizontalGap.ValueChanged, AddressOf SharedStyleValueChanged
        AddHandler NumericVerticalGap.ValueChanged, AddressOf SharedStyleValueChanged
        AddHandler ComboRowLabelPosition.SelectedIndexChanged, AddressOf SharedStyleValueChanged
        AddHandler ComboColumnLabelPlacement.SelectedIndexChanged, AddressOf SharedStyleValueChanged

        ' The Fill tab control is added before the Top title; WinForms docks the later-added
        ' control first, so the title takes its strip at the top and the tabs fill what remains.
        panel.Controls.Add(tabControl)
        panel.Controls.Add(titleLabel)
        Return panel
    End Function

    ''' <summary>
    ''' Group tab: per-preset layout settings. The table is created for 14 rows, and each
    ''' AddSettingsRow call appends one row style, for indexes 0 through 13 in order.
    ''' </summary>
    Private Function BuildLayoutTab() As TabPage
        Dim page As New TabPage(Loc("Group", "Group")) With {
            .BackColor = Color.White,
            .Padding = New Padding(7)
        }
        Dim form As TableLayoutPanel = CreateSettingsTable(14)

        AddSettingsRow(form, 0, Loc("GroupPresetName", "Group preset name"), TextBoxPresetName)
        AddSettingsRow(form, 1, Loc("BubblesPerQuestion", "Bubbles per question"), NumericColumns)
        AddSettingsRow(form, 2, Loc("ScorePerQuestion", "Score per question"), ComboQuestionScore)
        AddSettingsRow(form, 3, Loc("QuestionColumns", "Question columns"), NumericQuestionColumns)
        AddSettingsRow(form, 4, Loc("QuestionColumnSpacingMm", "Question column spacing (mm)"), NumericQuestionColumnGap)
        AddSettingsRow(form, 5, Loc("HorizontalBubbleSpacingMm", "Horizontal bubble spacing (mm)"), NumericHorizontalGap)
        AddSettingsRow(form, 6, Loc("VerticalBubbleSpacingMm", "Vertical bubble spacing (mm)"), NumericVerticalGap)
        AddSettingsRow(form, 7, Loc("ColumnOrientation", "Column orientation"), BuildAnswerOrientationHost())
        AddSettingsRow(form, 8, Loc("FillDirection", "Fill direction"), ComboFlowDirection)
        AddSettingsRow(form, 9, Loc("HorizontalDirection", "Horizontal direction"), ComboHorizontalDirection)
        AddSettingsRow(form, 10, Loc("VerticalDirection", "Vertical direction"), ComboVerticalDirection)
        AddSettingsRow(form, 11, Loc("GroupFrame", "Group frame"), ComboFrameStyle)
        AddSettingsRow(form, 12, Loc("GroupFrameThicknessMm", "Group frame thickness (mm)"), NumericFrameWidth)
        ' The frame color button sits on this tab rather than on the Style tab because the frame
        ' color is stored per preset, not in the shared style.
        ConfigureColorButton(ButtonFrameColor, Loc("FrameColor", "Frame color"))
        WizardToolTip.SetToolTip(ButtonFrameColor, Loc("QuestionColumnFrameColorForThisGroupOnly", "Question-column frame color for this group only"))
        AddHandler ButtonFrameColor.Click, AddressOf FrameColor_Click
        AddSettingsRow(form, 13, Loc("GroupFrameColor", "Group frame color"), ButtonFrameColor)

        page.Controls.Add(form)
        Return page
    End Function

    ''' <summary>
    ''' Hosts the two orientation radio buttons in their own panel; WinForms groups radio buttons by
    ''' container, so this pair stays independent of the style scope pair. With right-to-left flow,
    ''' Vertical, added first, appears rightmost.
    ''' </summary>
    Private Function BuildAnswerOrientationHost() As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = New Padding(2, 1, 2, 0)
        }
        panel.Controls.Add(RadioAnswerVertical)
        panel.Controls.Add(RadioAnswerHorizontal)
        Return panel
    End Function

    ''' <summary>
    ''' Labels tab: question numbering and bubble label settings. Question number position and
    ''' bubble label placement appear here, but they are shared-style values and are wired to
    ''' SharedStyleValueChanged.
    ''' </summary>
    Private Function BuildLabelsTab() As TabPage
        Dim page As New TabPage(Loc("Labels", "Labels")) With {
            .BackColor = Color.White,
            .Padding = New Padding(7)
        }
        Dim form As TableLayoutPanel = CreateSettingsTable(8)

        AddSettingsRow(form, 0, Loc("QuestionNumberSource", "Question number source"), ComboRowLabelSource)
        AddSettingsRow(form, 1, Loc("QuestionNumberStyle", "Question number style"), ComboRowLabelStyle)
        AddSettingsRow(form, 2, Loc("QuestionNumberPosition", "Question number position"), ComboRowLabelPosition)
        AddSettingsRow(form, 3, Loc("CustomQuestionLabels", "Custom question labels"), TextBoxRowCustom)
        AddSettingsRow(form, 4, Loc("BubbleLabelType", "Bubble label type"), ComboColumnLabelNumberingType)
        AddSettingsRow(form, 5, Loc("SequenceStart", "Sequence start"), NumericColumnLabelStartValue)
        AddSettingsRow(form, 6, Loc("CustomLabels", "Custom labels"), TextBoxColumnCustom)
        AddSettingsRow(form, 7, Loc("BubbleLabelPlacement", "Bubble label placement"), ComboColumnLabelPlacement)

        page.Controls.Add(form)
        Return page
    End Function

    ''' <summary>
    ''' Style tab: the values the shared style carries, plus the General/Custom switch that decides
    ''' whether they are shared or kept in this preset alone.
    ''' </summary>
    Private Function BuildSharedStyleTab() As TabPage
        Dim page As New TabPage(Loc("Style", "Style")) With {
            .BackColor = Color.White,
            .Padding = New Padding(7)
        }

        RadioStyleGeneral.Text = Loc("General", "General")
        RadioStyleGeneral.AutoSize = True
        RadioStyleGeneral.Checked = True
        RadioStyleGeneral.Cursor = Cursors.Hand
        RadioStyleCustom.Text = Loc("Custom", "Custom")
        RadioStyleCustom.AutoSize = True
        RadioStyleCustom.Cursor = Cursors.Hand

        Dim styleScopeSelectorPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 32,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(4, 4, 4, 0),
            .Margin = Padding.Empty
        }
        Dim styleScopeLabel As New Label With {
            .AutoSize = True,
            .Text = Loc("StyleScope", "Style scope:"),
            .TextAlign = ContentAlignment.MiddleRight,
            .Margin = New Padding(8, 3, 2, 0)
        }
        RadioStyleGeneral.Margin = New Padding(8, 2, 2, 0)
        RadioStyleCustom.Margin = New Padding(8, 2, 2, 0)
        ' The panel flows right to left, so the first-added Custom radio lands rightmost and the
        ' caption label, added last, ends up leftmost, reading 'Style scope:', General, Custom.
        styleScopeSelectorPanel.Controls.Add(RadioStyleCustom)
        styleScopeSelectorPanel.Controls.Add(RadioStyleGeneral)
        styleScopeSelectorPanel.Controls.Add(styleScopeLabel)

        LabelStyleScopeInfo.Dock = DockStyle.Top
        LabelStyleScopeInfo.Height = 38
        LabelStyleScopeInfo.TextAlign = ContentAlignment.MiddleRight
        LabelStyleScopeInfo.ForeColor = Color.FromArgb(78, 88, 98)
        LabelStyleScopeInfo.Padding = New Padding(4, 0, 4, 0)

        ' Seven rows: five editors, the read-only effective inside-size label, and the color grid,
        ' which AddSettingsRow gives a taller 58-pixel row.
        Dim styleForm As TableLayoutPanel = CreateSettingsTable(7)
        styleForm.Dock = DockStyle.Fill
        AddSettingsRow(styleForm, 0, Loc("BubbleDiameterMm", "Bubble diameter (mm)"), NumericBubbleDiameter)
        AddSettingsRow(styleForm, 1, Loc("BubbleBorderThicknessMm", "Bubble border thickness (mm)"), ComboBubbleBorderThickness)
        AddSettingsRow(styleForm, 2, Loc("Font", "Font"), ComboLabelFontFamily)
        AddSettingsRow(styleForm, 3, Loc("BaseFontSizePt", "Base font size (pt)"), NumericLabelFontSize)
        AddSettingsRow(styleForm, 4, Loc("BoldFont", "Bold font"), CheckBoxLabelBold)
        AddSettingsRow(styleForm, 5, Loc("EffectiveInsideBubbleSize", "Effective inside-bubble size"), LabelAutoInsideTextSize)

        Dim colorLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        With colorLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        End With
        ConfigureColorButton(ButtonBubbleFillColor, Loc("BubbleFill", "Bubble fill"))
        ConfigureColorButton(ButtonBubbleBorderColor, Loc("BubbleBorder", "Bubble border"))
        ConfigureColorButton(ButtonRowTextColor, Loc("QuestionText", "Question text"))
        ConfigureColorButton(ButtonColumnTextColor, Loc("BubbleText", "Bubble text"))
        WizardToolTip.SetToolTip(ButtonBubbleFillColor, Loc("BubbleFillColor", "Bubble fill color"))
        WizardToolTip.SetToolTip(ButtonBubbleBorderColor, Loc("BubbleBorderColor", "Bubble border color"))
        WizardToolTip.SetToolTip(ButtonRowTextColor, Loc("QuestionNumberColor", "Question number color"))
        WizardToolTip.SetToolTip(ButtonColumnTextColor, Loc("BubbleLabelColor", "Bubble label color"))
        WizardToolTip.SetToolTip(RadioStyleGeneral, Loc("ApplyStyleChangesToOtherGeneralBubbleGroups", "Apply style changes to other General bubble groups"))
        WizardToolTip.SetToolTip(RadioStyleCustom, Loc("KeepStyleChangesWithinThisGroupOnly", "Keep style changes within this group only"))
        AddHandler ButtonBubbleFillColor.Click, AddressOf BubbleFillColor_Click
        AddHandler ButtonBubbleBorderColor.Click, AddressOf BubbleBorderColor_Click
        AddHandler ButtonRowTextColor.Click, AddressOf RowTextColor_Click
        AddHandler ButtonColumnTextColor.Click, AddressOf ColumnTextColor_Click
        colorLayout.Controls.Add(ButtonBubbleFillColor, 0, 0)
        colorLayout.Controls.Add(ButtonBubbleBorderColor, 1, 0)
        colorLayout.Controls.Add(ButtonRowTextColor, 0, 1)
        colorLayout.Controls.Add(ButtonColumnTextColor, 1, 1)
        AddSettingsRow(styleForm, 6, Loc("Colors", "Colors"), colorLayout, 58.0F)

        ' The Fill form is added first, then the info label and the scope selector; since
        ' later-added controls dock first, the selector sits topmost with the info label beneath
        ' it.
        page.Controls.Add(styleForm)
        page.Controls.Add(LabelStyleScopeInfo)
        page.Controls.Add(styleScopeSelectorPanel)
        ' Sets the info text for the initial General selection; the scope radios update it later.
        UpdateStyleScopeInfo()
        Return page
    End Function

    ''' <summary>
    ''' Columns tab: a grid of start and end question numbers, one row per question column, and a
    ''' button that renumbers the rows into consecutive blocks.
    ''' </summary>
    Private Function BuildQuestionColumnsTab() As TabPage
        Dim page As New TabPage(Loc("Columns", "Columns")) With {
            .BackColor = Color.White,
            .Padding = New Padding(7)
        }

        Dim questionButtonsPanel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 34,
            .Padding = New Padding(0, 0, 0, 4)
        }
        Dim rangeTitleLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Text = Loc("StartAndEndOfEachQuestionColumn", "Start and end of each question column"),
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(75, 82, 88)
        }
        ButtonMakeRangesSequential.Text = Loc("AutoDistribute", "Auto distribute")
        ButtonMakeRangesSequential.Dock = DockStyle.Right
        ButtonMakeRangesSequential.Width = 86
        ButtonMakeRangesSequential.Cursor = Cursors.Hand
        questionButtonsPanel.Controls.Add(rangeTitleLabel)
        questionButtonsPanel.Controls.Add(ButtonMakeRangesSequential)

        Dim rangeHintLabel As New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 34,
            .Text = Loc("SafePreviewEveryColumnMustContainTheSameNumberOfQuestions", "Safe preview: every column must contain the same number of questions."),
            .ForeColor = Color.FromArgb(100, 108, 116),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' The grid is added before the hint and button strip, so those dock at the bottom and top
        ' first and the grid fills the rest.
        GridQuestionRanges.Dock = DockStyle.Fill
        page.Controls.Add(GridQuestionRanges)
        page.Controls.Add(rangeHintLabel)
        page.Controls.Add(questionButtonsPanel)

        Return page
    End Function

    ''' <summary>
    ''' Creates a two-column settings table split 43/57 with scrolling. It adds no row styles
    ''' itself: each AddSettingsRow call appends one, so rows are added in index order.
    ''' </summary>
    Private Shared Function CreateSettingsTable(rowCount As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = rowCount,
            .AutoScroll = True
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57.0F))
        Return table
    End Function

    ''' <summary>
    ''' Sets up a fixed grid: users cannot add, delete or resize rows, because rows are created only
    ''' from the question column count. Cells enter edit mode on focus so numbers can be typed
    ''' directly.
    ''' </summary>
    Private Sub ConfigureQuestionRangesGrid()
        GridQuestionRanges.AllowUserToAddRows = False
        GridQuestionRanges.AllowUserToDeleteRows = False
        GridQuestionRanges.AllowUserToResizeRows = False
        GridQuestionRanges.AllowUserToResizeColumns = False
        GridQuestionRanges.MultiSelect = False
        GridQuestionRanges.RowHeadersVisible = False
        GridQuestionRanges.SelectionMode = DataGridViewSelectionMode.CellSelect
        GridQuestionRanges.EditMode = DataGridViewEditMode.EditOnEnter
        GridQuestionRanges.AutoGenerateColumns = False
        GridQuestionRanges.BackgroundColor = Color.White
        GridQuestionRanges.BorderStyle = BorderStyle.FixedSingle
        GridQuestionRanges.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        GridQuestionRanges.ColumnHeadersHeight = 28
        GridQuestionRanges.RowTemplate.Height = 27

        ' Columns are named so the rest of the form reads and writes cells by the names
        ' StartNumber and EndNumber rather than by position; the first column only shows 'Column
        ' n' and is read-only.
        GridQuestionRanges.Columns.Clear()
        Dim columnNumberColumn As New DataGridViewTextBoxColumn With {
            .Name = "ColumnNumber",
            .HeaderText = Loc("Column", "Column"),
            .ReadOnly = True,
            .Width = 70,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim startNumberColumn As New DataGridViewTextBoxColumn With {
            .Name = "StartNumber",
            .HeaderText = Loc("Start", "Start"),
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }
        Dim endNumberColumn As New DataGridViewTextBoxColumn With {
            .Name = "EndNumber",
            .HeaderText = Loc("End", "End"),
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .SortMode = DataGridViewColumnSortMode.NotSortable
        }

        GridQuestionRanges.Columns.Add(columnNumberColumn)
        GridQuestionRanges.Columns.Add(startNumberColumn)
        GridQuestionRanges.Columns.Add(endNumberColumn)
    End Sub

    ''' <summary>
    ''' Preview side: title, navigation strip, painted preview and status label. PanelPreview is
    ''' invalidated on resize so DrawPreviewGrid recomputes its scale for the new size.
    ''' </summary>
    Private Function BuildPreviewPanel() As Panel
        Dim panel As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(9),
            .Margin = New Padding(6, 0, 0, 0),
            .BackColor = Color.White
        }

        Dim titleLabel As New Label With {
            .Text = Loc("Preview", "Preview"),
            .Dock = DockStyle.Top,
            .Height = 28,
            .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 45, 50),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        Dim navPanel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 36,
            .Padding = New Padding(0, 2, 0, 2)
        }

        ' The arrow glyphs use Segoe UI Symbol so the triangle characters render; the caption is
        ' not localized.
        ButtonPreviousPreset.Text = "◀"
        ButtonPreviousPreset.Width = 40
        ButtonPreviousPreset.Dock = DockStyle.Left
        ButtonPreviousPreset.Font = New Font("Segoe UI Symbol", 10.0F, FontStyle.Bold)
        ButtonPreviousPreset.Cursor = Cursors.Hand

        ButtonNextPreset.Text = "▶"
        ButtonNextPreset.Width = 40
        ButtonNextPreset.Dock = DockStyle.Right
        ButtonNextPreset.Font = New Font("Segoe UI Symbol", 10.0F, FontStyle.Bold)
        ButtonNextPreset.Cursor = Cursors.Hand

        LabelPresetPosition.Dock = DockStyle.Fill
        LabelPresetPosition.TextAlign = ContentAlignment.MiddleCenter
        LabelPresetPosition.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        LabelPresetPosition.ForeColor = Color.FromArgb(65, 70, 75)
        LabelPresetPosition.AutoEllipsis = True

        ' The Fill label is added first, so the left and right arrow buttons dock before it takes
        ' the middle.
        navPanel.Controls.Add(LabelPresetPosition)
        navPanel.Controls.Add(ButtonPreviousPreset)
        navPanel.Controls.Add(ButtonNextPreset)

        PanelPreview.Dock = DockStyle.Fill
        PanelPreview.BackColor = Color.WhiteSmoke
        PanelPreview.BorderStyle = BorderStyle.FixedSingle

        LabelStatus.Dock = DockStyle.Bottom
        LabelStatus.Height = 22
        LabelStatus.ForeColor = Color.FromArgb(95, 102, 108)
        LabelStatus.TextAlign = ContentAlignment.MiddleRight
        LabelStatus.AutoEllipsis = True

        AddHandler ButtonPreviousPreset.Click, AddressOf PreviousPreset_Click
        AddHandler ButtonNextPreset.Click, AddressOf NextPreset_Click
        AddHandler PanelPreview.Paint, AddressOf PanelPreview_Paint
        AddHandler PanelPreview.Resize, Sub(sender, e) PanelPreview.Invalidate()

        ' The preview is added first, so the status, navigation and title strips dock around it.
        panel.Controls.Add(PanelPreview)
        panel.Controls.Add(LabelStatus)
        panel.Controls.Add(navPanel)
        panel.Controls.Add(titleLabel)
        Return panel
    End Function

    ''' <summary>
    ''' All action buttons dock right and the last added docks first, so from right to left they
    ''' read Draw on Page, Save Shared Style, Save Group Preset, Delete Preset.
    ''' </summary>
    Private Function BuildBottomPanel() As Panel
        Dim panel As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0, 7, 0, 0)
        }

        ButtonSavePreset.Text = Loc("SaveGroupPreset", "Save Group Preset")
        ButtonSavePreset.Width = 112
        ButtonSavePreset.Height = 32
        ButtonSavePreset.Dock = DockStyle.Right
        ButtonSavePreset.Cursor = Cursors.Hand
        ButtonSavePreset.Margin = New Padding(6, 0, 0, 0)

        ButtonDeletePreset.Text = Loc("DeleteGroupPreset", "Delete Preset")
        ButtonDeletePreset.Width = 100
        ButtonDeletePreset.Height = 32
        ButtonDeletePreset.Dock = DockStyle.Right
        ButtonDeletePreset.Cursor = Cursors.Hand
        ButtonDeletePreset.Margin = New Padding(6, 0, 0, 0)

        ButtonSaveSharedStyle.Text = Loc("SaveSharedStyle", "Save Shared Style")
        ButtonSaveSharedStyle.Width = 126
        ButtonSaveSharedStyle.Height = 32
        ButtonSaveSharedStyle.Dock = DockStyle.Right
        ButtonSaveSharedStyle.Cursor = Cursors.Hand
        ButtonSaveSharedStyle.Margin = New Padding(6, 0, 0, 0)
        WizardToolTip.SetToolTip(ButtonSaveSharedStyle, Loc("SaveDiameterSpacingColorsAndLabelPlacementInAJSONFileForNewG", "Save diameter, spacing, colors and label placement in a JSON file for new grids."))

        ButtonDrawOnPage.Text = Loc("DrawOnPage", "Draw on Page")
        ButtonDrawOnPage.Width = 126
        ButtonDrawOnPage.Height = 32
        ButtonDrawOnPage.Dock = DockStyle.Right
        ButtonDrawOnPage.Cursor = Cursors.Hand
        ButtonDrawOnPage.Font = New Font("Segoe UI", 8.25F, FontStyle.Bold)

        AddHandler ButtonSavePreset.Click, AddressOf SavePreset_Click
        AddHandler ButtonDeletePreset.Click, AddressOf DeletePreset_Click
        AddHandler ButtonSaveSharedStyle.Click, AddressOf SaveSharedStyle_Click
        AddHandler ButtonDrawOnPage.Click, AddressOf DrawOnPage_Click

        panel.Controls.Add(ButtonDeletePreset)
        panel.Controls.Add(ButtonSavePreset)
        panel.Controls.Add(ButtonSaveSharedStyle)
        panel.Controls.Add(ButtonDrawOnPage)
        Return panel
    End Function

    ''' <summary>
    ''' Common sizing for editors in a settings row: 26 pixels tall with small margins, which fits
    ''' the default 31-pixel row.
    ''' </summary>
    Private Shared Sub ConfigureEditorControl(control As Control)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 2, 3, 2)
        control.Height = 26
    End Sub

    ''' <summary>
    ''' The label only displays what UpdateAutoInsideTextSizeLabel computes; 'Automatic' is its text
    ''' until the first update.
    ''' </summary>
    Private Sub ConfigureAutoInsideTextSizeLabel()
        LabelAutoInsideTextSize.Dock = DockStyle.Fill
        LabelAutoInsideTextSize.AutoSize = False
        LabelAutoInsideTextSize.TextAlign = ContentAlignment.MiddleRight
        LabelAutoInsideTextSize.ForeColor = Color.FromArgb(65, 70, 75)
        LabelAutoInsideTextSize.BackColor = Color.FromArgb(246, 248, 250)
        LabelAutoInsideTextSize.BorderStyle = BorderStyle.FixedSingle
        LabelAutoInsideTextSize.Padding = New Padding(6, 0, 0, 0)
        LabelAutoInsideTextSize.Text = Loc("Automatic", "Automatic")
        WizardToolTip.SetToolTip(LabelAutoInsideTextSize, Loc("ShowsTheSafeFontSizeInsideTheSelectedBubbleOversizedTextIsRe", "Shows the safe font size inside the selected bubble. Oversized text is reduced automatically."))
    End Sub

    Private Sub PopulateBubbleCalibrationCombos()
        ' The items cover the same 0.6 to 1.6 mm range as NumericBorderThickness in 0.2 mm steps,
        ' with 0.6 selected by default.
        PopulateBubbleCalibrationCombo(ComboBubbleBorderThickness, New Double() {0.6R, 0.8R, 1.0R, 1.2R, 1.4R, 1.6R}, 0.6R)
    End Sub

    ''' <summary>
    ''' Refills a combo with boxed Double values inside BeginUpdate/EndUpdate and selects the item
    ''' nearest the default; Finally ends the update even if the selection throws.
    ''' </summary>
    Private Shared Sub PopulateBubbleCalibrationCombo(combo As ComboBox, values() As Double, defaultValue As Double)
        combo.BeginUpdate()
        Try
            combo.Items.Clear()
            For Each value As Double In values
                combo.Items.Add(value)
            Next
            SelectBubbleCalibrationValue(combo, defaultValue)
        Finally
            combo.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Selects the item closest to the value, because a stored border width need not match an item.
    ''' For 0.95 the differences to 0.6, 0.8, 1.0 and 1.2 are 0.35, 0.15, 0.05 and 0.25, so 1.0 is
    ''' chosen; on an exact tie the strict comparison keeps the earlier item. Does nothing when the
    ''' combo has no items.
    ''' </summary>
    Private Shared Sub SelectBubbleCalibrationValue(combo As ComboBox, value As Double)
        If combo Is Nothing OrElse combo.Items.Count = 0 Then
            Return
        End If
        Dim bestIndex As Integer = 0
        Dim bestDifference As Double = Double.MaxValue
        For index As Integer = 0 To combo.Items.Count - 1
            Dim difference As Double = Math.Abs(CDbl(combo.Items(index)) - value)
            If difference < bestDifference Then
                bestDifference = difference
                bestIndex = index
            End If
        Next
        combo.SelectedIndex = bestIndex
    End Sub

    ''' <summary>
    ''' Copies the chosen thickness into NumericBorderThickness, clamped to its range, which then
    ''' raises SharedStyleValueChanged. It is skipped while loading, when LoadStyleValuesIntoEditor
    ''' itself syncs the combo to the numeric value.
    ''' </summary>
    Private Sub BubbleCalibrationCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _loadingPreset OrElse Not ReferenceEquals(sender, ComboBubbleBorderThickness) Then
            Return
        End If
        If ComboBubbleBorderThickness.SelectedItem Is Nothing Then
            Return
        End If
        Dim selectedValue As Double = CDbl(ComboBubbleBorderThickness.SelectedItem)
        NumericBorderThickness.Value = ClampDecimalToControl(NumericBorderThickness, CDec(selectedValue))
    End Sub

    ''' <summary>
    ''' Bounds are set before the value, so the default is assigned while the intended range is in
    ''' effect; each caller passes a default within its own range.
    ''' </summary>
    Private Shared Sub ConfigureNumericEditor(control As NumericUpDown, minimumValue As Decimal, maximumValue As Decimal, defaultValue As Decimal, decimalPlaces As Integer, incrementValue As Decimal)
        ConfigureEditorControl(control)
        control.Minimum = minimumValue
        control.Maximum = maximumValue
        control.Value = defaultValue
        control.DecimalPlaces = decimalPlaces
        control.Increment = incrementValue
        control.TextAlign = HorizontalAlignment.Left
    End Sub

    ''' <summary>
    ''' A drop-down list allows no free text, so SelectedItem is always an added item or Nothing;
    ''' IntegralHeight off lets the list keep the fixed 180-pixel height.
    ''' </summary>
    Private Shared Sub ConfigureComboEditor(control As ComboBox)
        ConfigureEditorControl(control)
        control.DropDownStyle = ComboBoxStyle.DropDownList
        control.IntegralHeight = False
        control.DropDownHeight = 180
    End Sub

    ''' <summary>
    ''' Only layout and caption are set here; ApplyColorButtonVisual later paints each button with
    ''' its color.
    ''' </summary>
    Private Shared Sub ConfigureColorButton(button As Button, caption As String)
        button.Text = caption
        button.Dock = DockStyle.Fill
        button.Margin = New Padding(1)
        button.FlatStyle = FlatStyle.Flat
        button.Cursor = Cursors.Hand
        button.Font = New Font("Segoe UI", 7.5F, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Appends one row style of the given height, then puts a right-aligned caption in column 0 and
    ''' the editor in column 1 at rowIndex.
    ''' </summary>
    Private Shared Sub AddSettingsRow(layout As TableLayoutPanel, rowIndex As Integer, labelText As String, editor As Control, Optional rowHeight As Single = 31.0F)
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
        Dim label As New Label With {
            .Text = labelText,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(55, 60, 65),
            .Margin = New Padding(0, 0, 5, 0),
            .AutoEllipsis = True
        }
        layout.Controls.Add(label, 0, rowIndex)
        layout.Controls.Add(editor, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Fills the option combos with PresetOption items carrying enum values. Order matters:
    ''' SelectOptionByValue falls back to index 0 when a value is not found, so the first option of
    ''' each combo acts as its default.
    ''' </summary>
    Private Sub PopulateComboBoxes()
        AddOption(ComboFlowDirection, Loc("AcrossRowsThenDown", "Across rows, then down"), OMRBubbleFlowDirection.AcrossThenDown)
        AddOption(ComboFlowDirection, Loc("DownThenAcrossColumns", "Down, then across columns"), OMRBubbleFlowDirection.DownThenAcross)
        AddOption(ComboHorizontalDirection, Loc("LeftToRight", "Left to Right"), OMRBubbleHorizontalDirection.LeftToRight)
        AddOption(ComboHorizontalDirection, Loc("RightToLeft", "Right to Left"), OMRBubbleHorizontalDirection.RightToLeft)
        AddOption(ComboVerticalDirection, Loc("TopToBottom", "Top to Bottom"), OMRBubbleVerticalDirection.TopToBottom)
        AddOption(ComboVerticalDirection, Loc("BottomToTop", "Bottom to Top"), OMRBubbleVerticalDirection.BottomToTop)
        AddOption(ComboRowLabelSource, Loc("QuestionRanges", "Question ranges"), OMRBubblePresetRowLabelSource.QuestionRanges)
        AddOption(ComboRowLabelSource, Loc("CustomText", "Custom text"), OMRBubblePresetRowLabelSource.CustomText)
        AddOption(ComboRowLabelStyle, Loc("None", "None"), OMRBubblePresetRowLabelStyle.None)
        AddOption(ComboRowLabelStyle, Loc("Plain1", "Plain  1"), OMRBubblePresetRowLabelStyle.Plain)
        AddOption(ComboRowLabelStyle, Loc("Parentheses1", "Parentheses  (1)"), OMRBubblePresetRowLabelStyle.Parentheses)
        AddOption(ComboRowLabelStyle, Loc("Brackets1", "Brackets  [1]"), OMRBubblePresetRowLabelStyle.Brackets)
        AddOption(ComboRowLabelStyle, Loc("NumberWithDot1", "Number with dot  1."), OMRBubblePresetRowLabelStyle.NumberDot)
        AddOption(ComboRowLabelPosition, Loc("Left", "Left"), OMRBubbleRowLabelPosition.Left)
        AddOption(ComboRowLabelPosition, Loc("Right", "Right"), OMRBubbleRowLabelPosition.Right)
        AddOption(ComboColumnLabelNumberingType, Loc("Numeric09", "Numeric 0-9"), OMRBubbleNumberingType.NumericZeroToNine)
        AddOption(ComboColumnLabelNumberingType, Loc("Numeric1N", "Numeric 1-N"), OMRBubbleNumberingType.NumericOneToN)
        AddOption(ComboColumnLabelNumberingType, Loc("UppercaseAZ", "Uppercase A-Z"), OMRBubbleNumberingType.UppercaseAtoZ)
        AddOption(ComboColumnLabelNumberingType, Loc("LowercaseAZ", "Lowercase a-z"), OMRBubbleNumberingType.LowercaseAtoZ)
        AddOption(ComboColumnLabelNumberingType, Loc("ArabicIndicDigits", "Arabic-Indic digits 0-9"), OMRBubbleNumberingType.ArabicIndicZeroToNine)
        AddOption(ComboColumnLabelNumberingType, Loc("Custom", "Custom"), OMRBubbleNumberingType.Custom)
        AddOption(ComboColumnLabelPlacement, Loc("None", "None"), OMRBubblePresetColumnLabelPlacement.None)
        AddOption(ComboColumnLabelPlacement, Loc("AboveBubbles", "Above bubbles"), OMRBubblePresetColumnLabelPlacement.AboveGrid)
        AddOption(ComboColumnLabelPlacement, Loc("InsideBubbles", "Inside bubbles"), OMRBubblePresetColumnLabelPlacement.InsideBubble)
        AddOption(ComboFrameStyle, Loc("None", "None"), OMRBubblePresetFrameStyle.None)
        AddOption(ComboFrameStyle, Loc("FrameForEachQuestionColumn", "Frame for each question column"), OMRBubblePresetFrameStyle.EachQuestionColumn)
        PopulateFontFamilyCombo()
    End Sub

    ''' <summary>
    ''' Lists installed font family names sorted without regard to case, skipping blank names, and
    ''' selects Segoe UI or, if it is absent, the first name.
    ''' </summary>
    Private Sub PopulateFontFamilyCombo()
        ComboLabelFontFamily.BeginUpdate()
        Try
            ComboLabelFontFamily.Items.Clear()
            Dim families As New List(Of String)()
            For Each family As FontFamily In FontFamily.Families
                If family IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(family.Name) Then
                    families.Add(family.Name)
                End If
            Next
            families.Sort(StringComparer.CurrentCultureIgnoreCase)
            For Each familyName As String In families
                ComboLabelFontFamily.Items.Add(familyName)
            Next
            Dim defaultIndex As Integer = ComboLabelFontFamily.FindStringExact("Segoe UI")
            If defaultIndex < 0 AndAlso ComboLabelFontFamily.Items.Count > 0 Then
                defaultIndex = 0
            End If
            If defaultIndex >= 0 Then
                ComboLabelFontFamily.SelectedIndex = defaultIndex
            End If
        Finally
            ComboLabelFontFamily.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Selects the normalized family name, then falls back to Segoe UI and then to the first item,
    ''' so a font name that is not installed here still leaves a valid selection.
    ''' </summary>
    Private Sub SelectFontFamily(fontFamilyName As String)
        Dim normalizedName As String = OMRBubbleTextSizing.NormalizeFontFamilyName(fontFamilyName)
        Dim selectedIndex As Integer = ComboLabelFontFamily.FindStringExact(normalizedName)
        If selectedIndex < 0 Then
            selectedIndex = ComboLabelFontFamily.FindStringExact("Segoe UI")
        End If
        If selectedIndex < 0 AndAlso ComboLabelFontFamily.Items.Count > 0 Then
            selectedIndex = 0
        End If
        If selectedIndex >= 0 Then
            ComboLabelFontFamily.SelectedIndex = selectedIndex
        End If
    End Sub

    ''' <summary>
    ''' Wrapping values in PresetOption lets the combo show localized text while code reads the enum
    ''' value.
    ''' </summary>
    Private Shared Sub AddOption(combo As ComboBox, displayText As String, value As Object)
        combo.Items.Add(New PresetOption(displayText, value))
    End Sub

    ''' <summary>
    ''' Shows a preset that is not part of the saved list. LoadPresetIntoEditor works only by index,
    ''' so a clone is appended, loaded, and removed again in Finally; the previous index is
    ''' restored, clamped to the list, leaving the saved list and position as they were while the
    ''' controls keep the detached preset's values.
    ''' </summary>
    Private Sub LoadDetachedPresetIntoEditor(preset As OMRBubbleGridPreset)
        If preset Is Nothing Then
            Return
        End If

        Dim previousPresetIndex As Integer = _currentPresetIndex
        Dim temporaryPresetIndex As Integer = _presets.Count
        _presets.Add(preset.ClonePreset())

        Try
            LoadPresetIntoEditor(temporaryPresetIndex)
        Finally
            _presets.RemoveAt(temporaryPresetIndex)
            If _presets.Count > 0 Then
                _currentPresetIndex = Math.Max(0, Math.Min(_presets.Count - 1, previousPresetIndex))
            Else
                _currentPresetIndex = 0
            End If
        End Try

        ' Navigation is refreshed after the index is restored, because the refresh inside
        ' LoadPresetIntoEditor ran while the temporary entry was current.
        UpdateNavigationText()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Loads the shared style into the style controls, creating a default style first so
    ''' _sharedStyle is no longer Nothing afterwards.
    ''' </summary>
    Private Sub LoadSharedStyleIntoEditor()
        If _sharedStyle Is Nothing Then
            _sharedStyle = New OMRBubbleSharedStyle()
        End If
        LoadStyleValuesIntoEditor(_sharedStyle)
    End Sub

    ''' <summary>
    ''' Writes style values to the controls, each clamped twice: first by the sizing rules, then to
    ''' the control's own range, since the NumericUpDown Value setter throws on out-of-range values.
    ''' The previous loading flag is restored rather than cleared because this runs nested inside
    ''' LoadPresetIntoEditor.
    ''' </summary>
    Private Sub LoadStyleValuesIntoEditor(styleValue As OMRBubbleSharedStyle)
        If styleValue Is Nothing Then
            styleValue = New OMRBubbleSharedStyle()
        End If
        Dim previousLoading As Boolean = _loadingPreset
        _loadingPreset = True
        Try
            NumericBubbleDiameter.Value = ClampDecimalToControl(NumericBubbleDiameter, CDec(OMRBubblePresetSizing.ClampBubbleDiameterMm(styleValue.BubbleDiameterMm)))
            NumericBorderThickness.Value = ClampDecimalToControl(NumericBorderThickness, CDec(OMRBubblePresetSizing.ClampBorderWidthMm(styleValue.BorderWidthMm)))
            NumericHorizontalGap.Value = ClampDecimalToControl(NumericHorizontalGap, CDec(Math.Max(0.0R, Math.Min(20.0R, styleValue.HorizontalBubbleGapMm))))
            NumericVerticalGap.Value = ClampDecimalToControl(NumericVerticalGap, CDec(Math.Max(0.0R, Math.Min(20.0R, styleValue.VerticalBubbleGapMm))))
            ' The combo is synced after the numeric value is set, selecting the nearest thickness
            ' step.
            SelectBubbleCalibrationValue(ComboBubbleBorderThickness, CDbl(NumericBorderThickness.Value))
            SelectFontFamily(styleValue.LabelFontFamily)
            NumericLabelFontSize.Value = ClampDecimalToControl(NumericLabelFontSize, CDec(OMRBubblePresetSizing.ClampLabelFontSizePt(styleValue.LabelFontSizePt)))
            CheckBoxLabelBold.Checked = styleValue.LabelBold
            ' Colors are stored as ARGB integers; Color.FromArgb restores the alpha channel as
            ' well.
            _bubbleFillColor = Color.FromArgb(styleValue.BubbleFillColorArgb)
            _bubbleBorderColor = Color.FromArgb(styleValue.BubbleBorderColorArgb)
            _rowTextColor = Color.FromArgb(styleValue.RowLabelTextColorArgb)
            _columnTextColor = Color.FromArgb(styleValue.ColumnLabelTextColorArgb)
            SelectOptionByValue(ComboRowLabelPosition, styleValue.RowLabelPosition)
            SelectOptionByValue(ComboColumnLabelPlacement, styleValue.ColumnLabelPlacement)
            UpdateColorButtonVisuals()
            UpdateAutoInsideTextSizeLabel()
        Finally
            _loadingPreset = previousLoading
        End Try
    End Sub

    ''' <summary>
    ''' Builds a shared style snapshot from the current controls, clamped as on load; with no font
    ''' selected it uses Segoe UI.
    ''' </summary>
    Private Function BuildSharedStyleFromEditor() As OMRBubbleSharedStyle
        Return New OMRBubbleSharedStyle With {
            .BubbleDiameterMm = OMRBubblePresetSizing.ClampBubbleDiameterMm(CDbl(NumericBubbleDiameter.Value)),
            .HorizontalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, CDbl(NumericHorizontalGap.Value))),
            .VerticalBubbleGapMm = Math.Max(0.0R, Math.Min(20.0R, CDbl(NumericVerticalGap.Value))),
            .BorderWidthMm = OMRBubblePresetSizing.ClampBorderWidthMm(CDbl(NumericBorderThickness.Value)),
            .BubbleFillColorArgb = _bubbleFillColor.ToArgb(),
            .BubbleBorderColorArgb = _bubbleBorderColor.ToArgb(),
            .LabelFontFamily = OMRBubbleTextSizing.NormalizeFontFamilyName(If(TryCast(ComboLabelFontFamily.SelectedItem, String), "Segoe UI")),
            .LabelFontSizePt = OMRBubblePresetSizing.ClampLabelFontSizePt(CDbl(NumericLabelFontSize.Value)),
            .LabelBold = CheckBoxLabelBold.Checked,
            .RowLabelTextColorArgb = _rowTextColor.ToArgb(),
            .ColumnLabelTextColorArgb = _columnTextColor.ToArgb(),
            .RowLabelPosition = CType(GetSelectedOptionValue(ComboRowLabelPosition), OMRBubbleRowLabelPosition),
            .ColumnLabelPlacement = CType(GetSelectedOptionValue(ComboColumnLabelPlacement), OMRBubblePresetColumnLabelPlacement)
        }
    End Function

    ''' <summary>
    ''' Copies the shared style onto each General-scope preset in the list, changing those presets
    ''' in place; Custom presets and Nothing entries are left untouched.
    ''' </summary>
    Private Sub ApplySharedStyleToPresetCollection()
        If _sharedStyle Is Nothing Then
            Return
        End If
        For Each presetValue As OMRBubbleGridPreset In _presets
            If presetValue IsNot Nothing AndAlso presetValue.StyleScope = OMRBubbleStyleScope.General Then
                _sharedStyle.ApplyToPreset(presetValue)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the preset at index, clamped into range, into every control, after normalizing its
    ''' ranges in place. Style values come from the preset when it is Custom or an existing grid is
    ''' edited; otherwise the shared style is loaded, and the preset's own gaps and label placement
    ''' are not shown. Does nothing for an empty list.
    ''' </summary>
    Private Sub LoadPresetIntoEditor(index As Integer)
        If _presets.Count = 0 Then
            Return
        End If
        ' Example: with three presets, index 5 becomes 2 and -1 becomes 0.
        _currentPresetIndex = Math.Max(0, Math.Min(_presets.Count - 1, index))
        Dim preset As OMRBubbleGridPreset = _presets(_currentPresetIndex)

        ' This sets the flag and clears it in Finally instead of restoring a previous value.
        _loadingPreset = True
        Try
            OMRBubblePresetLayout.NormalizeRangesOnPreset(preset)
            RadioStyleGeneral.Checked = preset.StyleScope = OMRBubbleStyleScope.General
            RadioStyleCustom.Checked = preset.StyleScope = OMRBubbleStyleScope.Custom
            If preset.StyleScope = OMRBubbleStyleScope.Custom OrElse _editingExistingBubbleGrid Then
                LoadStyleValuesIntoEditor(OMRBubbleSharedStyle.FromPreset(preset))
            Else
                LoadSharedStyleIntoEditor()
            End If
            TextBoxPresetName.Text = preset.Name
            ' NumericRows mirrors the preset's total row count; BuildPresetFromEditor later
            ' overwrites it from the ranges.
            NumericRows.Value = ClampDecimalToControl(NumericRows, CDec(preset.RowCount))
            NumericColumns.Value = ClampDecimalToControl(NumericColumns, CDec(preset.ColumnCount))
            SelectQuestionScoreInCombo(preset.ScorePerQuestion)
            NumericQuestionColumns.Value = ClampDecimalToControl(NumericQuestionColumns, CDec(preset.QuestionColumnCount))
            NumericQuestionColumnGap.Value = ClampDecimalToControl(NumericQuestionColumnGap, CDec(preset.QuestionColumnGapMm))

            SelectOptionByValue(ComboFlowDirection, preset.FlowDirection)
            SelectOptionByValue(ComboHorizontalDirection, preset.HorizontalDirection)
            SelectOptionByValue(ComboVerticalDirection, preset.VerticalDirection)
            RadioAnswerHorizontal.Checked = preset.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal
            RadioAnswerVertical.Checked = preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical
            SelectOptionByValue(ComboRowLabelSource, preset.RowLabelSource)
            SelectOptionByValue(ComboRowLabelStyle, preset.RowLabelStyle)
            ' Label position and placement are shared-style values, so for General presets the
            ' selections made by LoadSharedStyleIntoEditor above are kept.
            If preset.StyleScope = OMRBubbleStyleScope.Custom OrElse _editingExistingBubbleGrid Then
                SelectOptionByValue(ComboRowLabelPosition, preset.RowLabelPosition)
                SelectOptionByValue(ComboColumnLabelPlacement, preset.ColumnLabelPlacement)
            End If
            SelectOptionByValue(ComboFrameStyle, preset.FrameStyle)

            TextBoxRowCustom.Text = preset.RowLabelCustomSequence
            SelectOptionByValue(ComboColumnLabelNumberingType, preset.ColumnLabelNumberingType)
            NumericColumnLabelStartValue.Value = ClampDecimalToControl(NumericColumnLabelStartValue, CDec(preset.ColumnLabelStartValue))
            TextBoxColumnCustom.Text = preset.ColumnLabelCustomSequence

            ' The same rule as above for the bubble gaps: General presets keep the shared gap
            ' values already loaded.
            If preset.StyleScope = OMRBubbleStyleScope.Custom OrElse _editingExistingBubbleGrid Then
                NumericHorizontalGap.Value = ClampDecimalToControl(NumericHorizontalGap, CDec(preset.HorizontalBubbleGapMm))
                NumericVerticalGap.Value = ClampDecimalToControl(NumericVerticalGap, CDec(preset.VerticalBubbleGapMm))
            End If
            NumericFrameWidth.Value = ClampDecimalToControl(NumericFrameWidth, CDec(preset.FrameWidthMm))
            ' The frame color is always taken from the preset, as it is not part of the shared
            ' style.
            _frameColor = Color.FromArgb(preset.FrameColorArgb)
            ' The grid rows are rebuilt from the normalized ranges, discarding any unsaved grid
            ' edits of the previous preset.
            LoadQuestionRangesIntoGrid(preset)

            UpdateColorButtonVisuals()
            UpdateConditionalEditorState()
            UpdateStyleScopeInfo()
            UpdateAutoInsideTextSizeLabel()
            UpdateNavigationText()
            ' Clearing the status drops messages left over from the previous preset, such as
            ' 'modified'.
            LabelStatus.Text = String.Empty
        Finally
            _loadingPreset = False
        End Try

        ' Invalidated after the flag is cleared; the paint handler rebuilds a preset from the
        ' controls anyway.
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Example: 25 into a control limited to 1 to 10 returns 10.
    ''' </summary>
    Private Shared Function ClampDecimalToControl(control As NumericUpDown, value As Decimal) As Decimal
        Return Math.Max(control.Minimum, Math.Min(control.Maximum, value))
    End Function

    ''' <summary>
    ''' Handles three states: editing an existing grid (navigation and delete off), an empty list,
    ''' and a list with or without a saved file. The arrows need a saved file and at least two
    ''' presets; delete needs only a saved file.
    ''' </summary>
    Private Sub UpdateNavigationText()
        If _editingExistingBubbleGrid Then
            LabelPresetPosition.Text = Loc("EditingCurrentObject", "Editing current object")
            ButtonPreviousPreset.Enabled = False
            ButtonNextPreset.Enabled = False
            ButtonDeletePreset.Enabled = False
            Return
        End If
        If _presets.Count = 0 Then
            LabelPresetPosition.Text = Loc("NoSavedPresets", "No saved presets")
            ButtonPreviousPreset.Enabled = False
            ButtonNextPreset.Enabled = False
            ButtonDeletePreset.Enabled = False
            Return
        End If
        ' Example: the second of five presets, named Quiz, shows 'Saved 2 / 5 — Quiz'; without a
        ' saved file only 'Not saved — Quiz' appears.
        If _hasSavedPresetFile Then
            LabelPresetPosition.Text = Loc("Saved", "Saved ") & (_currentPresetIndex + 1).ToString() & " / " & _presets.Count.ToString() & " — " & _presets(_currentPresetIndex).Name
        Else
            LabelPresetPosition.Text = Loc("NotSaved", "Not saved — ") & _presets(_currentPresetIndex).Name
        End If
        Dim canNavigate As Boolean = _hasSavedPresetFile AndAlso _presets.Count > 1
        ButtonPreviousPreset.Enabled = canNavigate
        ButtonNextPreset.Enabled = canNavigate
        ButtonDeletePreset.Enabled = _hasSavedPresetFile
    End Sub

    ''' <summary>
    ''' Selects the item equal to the score; scores outside 0 to 1000 are treated as 1. A valid
    ''' score missing from the list, such as 7.5, is appended and selected, so the list can grow
    ''' during a session.
    ''' </summary>
    Private Sub SelectQuestionScoreInCombo(points As Decimal)
        Dim normalizedValue As Decimal = If(points >= 0D AndAlso points <= 1000D, points, 1D)
        For index As Integer = 0 To ComboQuestionScore.Items.Count - 1
            If CDec(ComboQuestionScore.Items(index)) = normalizedValue Then
                ComboQuestionScore.SelectedIndex = index
                Return
            End If
        Next
        ComboQuestionScore.Items.Add(normalizedValue)
        ComboQuestionScore.SelectedIndex = ComboQuestionScore.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Falls back to a score of 1 when nothing is selected.
    ''' </summary>
    Private Function GetSelectedQuestionScore() As Decimal
        If ComboQuestionScore.SelectedItem Is Nothing Then
            Return 1D
        End If
        Return CDec(ComboQuestionScore.SelectedItem)
    End Function

    ''' <summary>
    ''' Selects the option whose value equals the given one, compared with Object.Equals, so boxed
    ''' enum values must share type and value. If the value is Nothing or not found, the first
    ''' option is selected.
    ''' </summary>
    Private Shared Sub SelectOptionByValue(combo As ComboBox, value As Object)
        For index As Integer = 0 To combo.Items.Count - 1
            Dim optionValue As PresetOption = TryCast(combo.Items(index), PresetOption)
            If optionValue IsNot Nothing AndAlso value IsNot Nothing AndAlso optionValue.Value IsNot Nothing AndAlso Object.Equals(optionValue.Value, value) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
        If combo.Items.Count > 0 Then
            combo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns the selected option's value, or Nothing when no PresetOption is selected; callers
    ''' convert it with CType or CInt.
    ''' </summary>
    Private Shared Function GetSelectedOptionValue(combo As ComboBox) As Object
        Dim selectedOption As PresetOption = TryCast(combo.SelectedItem, PresetOption)
        Return If(selectedOption Is Nothing, Nothing, selectedOption.Value)
    End Function

    ''' <summary>
    ''' Commits input still being typed: Validate validates the focused control, which makes a
    ''' NumericUpDown accept its typed text, and EndEdit commits a grid cell still in edit mode, so
    ''' the preset built next sees the last keystrokes.
    ''' </summary>
    Private Sub CommitPendingEditorChanges()
        Validate()
        If GridQuestionRanges.IsCurrentCellInEditMode Then
            GridQuestionRanges.EndEdit()
        End If
    End Sub

    ''' <summary>
    ''' Builds a new preset from the controls. Besides save and draw, every repaint and the
    ''' inside-size label call it, so it stays free of dialogs and status changes; its only write to
    ''' the form is NumericRows, which has no change handler.
    ''' </summary>
    Private Function BuildPresetFromEditor() As OMRBubbleGridPreset
        Dim presetName As String = TextBoxPresetName.Text.Trim()
        ' An empty or whitespace name falls back to the localized 'Bubble preset'; since saving
        ' matches by name, unnamed presets replace one another.
        If presetName.Length = 0 Then
            presetName = Loc("BubblePreset", "Bubble preset")
        End If

        Dim questionRanges As List(Of OMRBubblePresetQuestionRange) = ReadQuestionRangesFromGrid()

        ' Style fields are first filled from the controls; for General scope they are then
        ' overwritten by the shared style built from the same controls, which also clamps both
        ' gaps to 0 to 20 mm. Question labels always use Custom numbering with the sequence text,
        ' and ShowColumnLabels is true only for labels above the grid, while inside-bubble labels
        ' depend on placement alone.
        Dim preset As New OMRBubbleGridPreset With {
            .Name = presetName,
            .ScorePerQuestion = GetSelectedQuestionScore(),
            .ColumnCount = CInt(NumericColumns.Value),
            .FlowDirection = CType(GetSelectedOptionValue(ComboFlowDirection), OMRBubbleFlowDirection),
            .HorizontalDirection = CType(GetSelectedOptionValue(ComboHorizontalDirection), OMRBubbleHorizontalDirection),
            .VerticalDirection = CType(GetSelectedOptionValue(ComboVerticalDirection), OMRBubbleVerticalDirection),
            .AnswerOrientation = GetCurrentAnswerOrientation(),
            .StyleScope = GetCurrentStyleScope(),
            .RowLabelSource = CType(GetSelectedOptionValue(ComboRowLabelSource), OMRBubblePresetRowLabelSource),
            .RowLabelStyle = CType(GetSelectedOptionValue(ComboRowLabelStyle), OMRBubblePresetRowLabelStyle),
            .ShowRowLabels = CInt(GetSelectedOptionValue(ComboRowLabelStyle)) <> 4,
            .RowLabelNumberingType = OMRBubbleNumberingType.Custom,
            .RowLabelCustomSequence = TextBoxRowCustom.Text.Trim(),
            .ColumnLabelPlacement = CType(GetSelectedOptionValue(ComboColumnLabelPlacement), OMRBubblePresetColumnLabelPlacement),
            .ShowColumnLabels = CInt(GetSelectedOptionValue(ComboColumnLabelPlacement)) = CInt(OMRBubblePresetColumnLabelPlacement.AboveGrid),
            .ColumnLabelNumberingType = CType(GetSelectedOptionValue(ComboColumnLabelNumberingType), OMRBubbleNumberingType),
            .ColumnLabelStartValue = CInt(NumericColumnLabelStartValue.Value),
            .ColumnLabelCustomSequence = TextBoxColumnCustom.Text.Trim(),
            .RowLabelPosition = CType(GetSelectedOptionValue(ComboRowLabelPosition), OMRBubbleRowLabelPosition),
            .QuestionColumnCount = CInt(NumericQuestionColumns.Value),
            .QuestionColumnGapMm = CDbl(NumericQuestionColumnGap.Value),
            .QuestionRanges = questionRanges,
            .FrameStyle = CType(GetSelectedOptionValue(ComboFrameStyle), OMRBubblePresetFrameStyle),
            .FrameColorArgb = _frameColor.ToArgb(),
            .FrameWidthMm = CDbl(NumericFrameWidth.Value),
            .BubbleDiameterMm = OMRBubblePresetSizing.ClampBubbleDiameterMm(CDbl(NumericBubbleDiameter.Value)),
            .LabelFontFamily = If(TryCast(ComboLabelFontFamily.SelectedItem, String), "Segoe UI"),
            .LabelFontSizePt = OMRBubblePresetSizing.ClampLabelFontSizePt(CDbl(NumericLabelFontSize.Value)),
            .LabelBold = CheckBoxLabelBold.Checked,
            .HorizontalBubbleGapMm = CDbl(NumericHorizontalGap.Value),
            .VerticalBubbleGapMm = CDbl(NumericVerticalGap.Value),
            .BorderWidthMm = OMRBubblePresetSizing.ClampBorderWidthMm(CDbl(NumericBorderThickness.Value)),
            .BubbleFillColorArgb = _bubbleFillColor.ToArgb(),
            .BubbleBorderColorArgb = _bubbleBorderColor.ToArgb(),
            .TextColorArgb = _rowTextColor.ToArgb(),
            .RowLabelTextColorArgb = _rowTextColor.ToArgb(),
            .ColumnLabelTextColorArgb = _columnTextColor.ToArgb(),
            .HasSeparatedTextColors = True
        }

        If preset.StyleScope = OMRBubbleStyleScope.General Then
            BuildSharedStyleFromEditor().ApplyToPreset(preset)
        End If

        ' RowCount is derived from the ranges rather than read from NumericRows, and written back
        ' to that control clamped to 1 to 1000.
        preset.RowCount = OMRBubblePresetLayout.GetTotalQuestionRows(preset)
        NumericRows.Value = ClampDecimalToControl(NumericRows, CDec(preset.RowCount))
        Return preset
    End Function

    ''' <summary>
    ''' Reads each grid row as a range using invariant culture. Integer.TryParse writes 0 to its
    ''' result when parsing fails, so an empty or non-numeric cell reads as 0. An empty grid yields
    ''' one default range, so callers always get at least one.
    ''' </summary>
    Private Function ReadQuestionRangesFromGrid() As List(Of OMRBubblePresetQuestionRange)
        Dim result As New List(Of OMRBubblePresetQuestionRange)()
        For rowIndex As Integer = 0 To GridQuestionRanges.Rows.Count - 1
            Dim row As DataGridViewRow = GridQuestionRanges.Rows(rowIndex)
            If row Is Nothing Then
                Continue For
            End If

            Dim startNumber As Integer = 0
            Dim endNumber As Integer = -1
            Integer.TryParse(Convert.ToString(row.Cells("StartNumber").Value, CultureInfo.InvariantCulture), startNumber)
            Integer.TryParse(Convert.ToString(row.Cells("EndNumber").Value, CultureInfo.InvariantCulture), endNumber)

            result.Add(New OMRBubblePresetQuestionRange With {
                .StartNumber = startNumber,
                .EndNumber = endNumber
            })
        Next

        If result.Count = 0 Then
            result.Add(New OMRBubblePresetQuestionRange())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rebuilds the grid from the normalized ranges, one row per range labelled Column 1, Column 2
    ''' and so on; it runs under _loadingPreset set by LoadPresetIntoEditor.
    ''' </summary>
    Private Sub LoadQuestionRangesIntoGrid(preset As OMRBubbleGridPreset)
        Dim ranges As List(Of OMRBubblePresetQuestionRange) = OMRBubblePresetLayout.GetNormalizedRanges(preset)
        GridQuestionRanges.Rows.Clear()
        For rowIndex As Integer = 0 To ranges.Count - 1
            Dim range As OMRBubblePresetQuestionRange = ranges(rowIndex)
            GridQuestionRanges.Rows.Add(Loc("Column2", "Column ") & (rowIndex + 1).ToString(), range.StartNumber, range.EndNumber)
        Next
    End Sub

    ''' <summary>
    ''' Sets the row count to the requested columns, clamped to 1 to 10. Existing ranges are kept in
    ''' order up to the new count and extra ones dropped. New ranges continue after the last end
    ''' with the last range's length, or 10 when that length is not positive. Example: ranges 1-20
    ''' and 21-40 resized to 4, with a last length of 20, add 41-60 and 61-80.
    ''' </summary>
    Private Sub ResizeQuestionRangesGrid(requestedCount As Integer)
        Dim targetCount As Integer = Math.Max(1, Math.Min(10, requestedCount))
        Dim existingRanges As List(Of OMRBubblePresetQuestionRange) = ReadQuestionRangesFromGrid()
        If existingRanges.Count = 0 Then
            existingRanges.Add(New OMRBubblePresetQuestionRange())
        End If

        Dim resized As New List(Of OMRBubblePresetQuestionRange)()
        For rangeIndex As Integer = 0 To Math.Min(targetCount, existingRanges.Count) - 1
            resized.Add(existingRanges(rangeIndex).CloneRange())
        Next

        Dim defaultLength As Integer = 10
        If resized.Count > 0 Then
            Dim lastRangeLength As Integer = OMRBubblePresetLayout.GetRangeLength(resized(resized.Count - 1))
            If lastRangeLength > 0 Then
                defaultLength = lastRangeLength
            End If
        End If

        Do While resized.Count < targetCount
            Dim startNumber As Integer = 1
            If resized.Count > 0 Then
                startNumber = resized(resized.Count - 1).EndNumber + 1
            End If
            Dim newRange As New OMRBubblePresetQuestionRange With {
                .StartNumber = startNumber,
                .EndNumber = startNumber + defaultLength - 1
            }
            resized.Add(newRange)
        Loop

        GridQuestionRanges.Rows.Clear()
        For rangeIndex As Integer = 0 To resized.Count - 1
            Dim rangeValue As OMRBubblePresetQuestionRange = resized(rangeIndex)
            GridQuestionRanges.Rows.Add(Loc("Column2", "Column ") & (rangeIndex + 1).ToString(), rangeValue.StartNumber, rangeValue.EndNumber)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the grid under the loading flag so the row changes raise no edits, then reports a
    ''' single change.
    ''' </summary>
    Private Sub QuestionColumnCount_ValueChanged(sender As Object, e As EventArgs)
        If _loadingPreset Then
            Return
        End If
        _loadingPreset = True
        Try
            ResizeQuestionRangesGrid(CInt(NumericQuestionColumns.Value))
        Finally
            _loadingPreset = False
        End Try
        EditorValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Header cells report row -1 and are ignored.
    ''' </summary>
    Private Sub QuestionRangesGrid_ValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If _loadingPreset OrElse e Is Nothing OrElse e.RowIndex < 0 Then
            Return
        End If
        EditorValueChanged(sender, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' After a start or end cell is edited, text that parses as an integer is stored back as an
    ''' Integer so later reads see a number; unparsable text stays as typed and reads as 0 in
    ''' ReadQuestionRangesFromGrid.
    ''' </summary>
    Private Sub QuestionRangesGrid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If _loadingPreset OrElse e Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If

        Dim columnName As String = GridQuestionRanges.Columns(e.ColumnIndex).Name
        If String.Equals(columnName, "StartNumber", StringComparison.Ordinal) OrElse String.Equals(columnName, "EndNumber", StringComparison.Ordinal) Then
            Dim editedCell As DataGridViewCell = GridQuestionRanges.Rows(e.RowIndex).Cells(e.ColumnIndex)
            Dim parsedValue As Integer = 0
            If Integer.TryParse(Convert.ToString(editedCell.Value, CultureInfo.InvariantCulture), parsedValue) Then
                editedCell.Value = parsedValue
            End If
        End If

        EditorValueChanged(sender, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Renumbers every row into back-to-back blocks of the first range's length (10 if not
    ''' positive), starting at the first start but never below 0. Example: a first row 1-15 with a
    ''' length of 15 and three rows gives 1-15, 16-30 and 31-45. Cells are written under the loading
    ''' flag and the change is reported once.
    ''' </summary>
    Private Sub MakeRangesSequential_Click(sender As Object, e As EventArgs)
        Dim ranges As List(Of OMRBubblePresetQuestionRange) = ReadQuestionRangesFromGrid()
        If ranges.Count = 0 Then
            Return
        End If

        Dim rangeLength As Integer = OMRBubblePresetLayout.GetRangeLength(ranges(0))
        If rangeLength < 1 Then
            rangeLength = 10
        End If

        Dim nextStart As Integer = Math.Max(0, ranges(0).StartNumber)
        _loadingPreset = True
        Try
            For rowIndex As Integer = 0 To GridQuestionRanges.Rows.Count - 1
                Dim endNumber As Integer = nextStart + rangeLength - 1
                GridQuestionRanges.Rows(rowIndex).Cells("StartNumber").Value = nextStart
                GridQuestionRanges.Rows(rowIndex).Cells("EndNumber").Value = endNumber
                nextStart = endNumber + 1
            Next
        Finally
            _loadingPreset = False
        End Try
        EditorValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Enables only the editors that matter for the current selections, and returns early while any
    ''' of the five combos has no selection, such as before they are populated.
    ''' </summary>
    Private Sub UpdateConditionalEditorState()
        If ComboRowLabelStyle.SelectedItem Is Nothing OrElse ComboRowLabelSource.SelectedItem Is Nothing OrElse ComboColumnLabelNumberingType.SelectedItem Is Nothing OrElse ComboColumnLabelPlacement.SelectedItem Is Nothing OrElse ComboFrameStyle.SelectedItem Is Nothing Then
            Return
        End If

        Dim rowStyle As OMRBubblePresetRowLabelStyle = CType(GetSelectedOptionValue(ComboRowLabelStyle), OMRBubblePresetRowLabelStyle)
        Dim rowSource As OMRBubblePresetRowLabelSource = CType(GetSelectedOptionValue(ComboRowLabelSource), OMRBubblePresetRowLabelSource)
        Dim columnPlacement As OMRBubblePresetColumnLabelPlacement = CType(GetSelectedOptionValue(ComboColumnLabelPlacement), OMRBubblePresetColumnLabelPlacement)
        Dim frameStyle As OMRBubblePresetFrameStyle = CType(GetSelectedOptionValue(ComboFrameStyle), OMRBubblePresetFrameStyle)

        Dim shouldShowRowLabels As Boolean = rowStyle <> OMRBubblePresetRowLabelStyle.None
        ComboRowLabelSource.Enabled = shouldShowRowLabels
        ComboRowLabelPosition.Enabled = shouldShowRowLabels
        ' Custom question labels need visible numbers and the Custom text source; the source and
        ' position combos need only visible numbers.
        TextBoxRowCustom.Enabled = shouldShowRowLabels AndAlso rowSource = OMRBubblePresetRowLabelSource.CustomText

        Dim numberingType As OMRBubbleNumberingType = CType(GetSelectedOptionValue(ComboColumnLabelNumberingType), OMRBubbleNumberingType)
        ComboColumnLabelNumberingType.Enabled = columnPlacement <> OMRBubblePresetColumnLabelPlacement.None
        ' The start value applies to labels above the grid with any numbering type, but inside
        ' bubbles only with 1-N numbering; the custom text box needs Custom numbering, and all
        ' three are disabled when placement is None.
        NumericColumnLabelStartValue.Enabled = columnPlacement <> OMRBubblePresetColumnLabelPlacement.None AndAlso (columnPlacement <> OMRBubblePresetColumnLabelPlacement.InsideBubble OrElse numberingType = OMRBubbleNumberingType.NumericOneToN)
        TextBoxColumnCustom.Enabled = columnPlacement <> OMRBubblePresetColumnLabelPlacement.None AndAlso numberingType = OMRBubbleNumberingType.Custom

        Dim frameEnabled As Boolean = frameStyle <> OMRBubblePresetFrameStyle.None
        NumericFrameWidth.Enabled = frameEnabled
        ButtonFrameColor.Enabled = frameEnabled
        NumericHorizontalGap.Enabled = True
        NumericVerticalGap.Enabled = True
    End Sub

    ''' <summary>
    ''' Checks a built preset in a fixed order and stops at the first failure, returning the message
    ''' through validationMessage: ranges, enough custom question labels, enough custom bubble
    ''' labels, an inside font of at least 4 pt, and a measured grid with visual margins that fits
    ''' an A4 page of 210 by 297 mm. Label failures also focus and select the text box to fix.
    ''' </summary>
    Private Function ValidatePresetForSaveOrDraw(preset As OMRBubbleGridPreset, ByRef validationMessage As String) As Boolean
        validationMessage = String.Empty
        If preset Is Nothing Then
            validationMessage = Loc("BubblePresetIsUnavailable", "Bubble preset is unavailable.")
            Return False
        End If

        If Not OMRBubblePresetLayout.ValidateRanges(preset, validationMessage) Then
            Return False
        End If

        Dim totalRows As Integer = OMRBubblePresetLayout.GetTotalQuestionRows(preset)
        ' Custom labels are needed only when question numbers are shown and come from custom text.
        ' Example: if the ranges total 40 rows, at least 40 entries separated by commas,
        ' semicolons or bars are required.
        If preset.RowLabelStyle <> OMRBubblePresetRowLabelStyle.None AndAlso preset.RowLabelSource = OMRBubblePresetRowLabelSource.CustomText Then
            Dim rowCustoms As String() = SplitCustomLabels(preset.RowLabelCustomSequence)
            If rowCustoms.Length < totalRows Then
                validationMessage = Loc("EnterAtLeast", "Enter at least ") & totalRows.ToString() & Loc("CustomQuestionLabelsOrSelectQuestionRanges", " custom question labels, or select question ranges.")
                TextBoxRowCustom.Focus()
                TextBoxRowCustom.SelectAll()
                Return False
            End If
        End If

        If preset.ColumnLabelPlacement <> OMRBubblePresetColumnLabelPlacement.None Then
            If preset.ColumnLabelNumberingType = OMRBubbleNumberingType.Custom Then
                Dim columnCustoms As String() = SplitCustomLabels(preset.ColumnLabelCustomSequence)
                If columnCustoms.Length < preset.ColumnCount Then
                    validationMessage = Loc("EnterAtLeast", "Enter at least ") & preset.ColumnCount.ToString() & Loc("CustomBubbleLabels", " custom bubble labels.")
                    TextBoxColumnCustom.Focus()
                    TextBoxColumnCustom.SelectAll()
                    Return False
                End If
            End If
            ' The 4 pt floor matches the one in UpdateAutoInsideTextSizeLabel, so the label's 'too
            ' long' warning and this error agree.
            If preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble Then
                Dim maximumFontSize As Double = OMRBubblePresetSizing.CalculateMaximumInsideLabelFontSizePt(preset)
                If maximumFontSize < 4.0R Then
                    validationMessage = Loc("ABubbleLabelIsTooLongToFitLegiblyInsideTheSelectedBubbleShor", "A bubble label is too long to fit legibly inside the selected bubble. Shorten it or place it above the bubbles.")
                    TextBoxColumnCustom.Focus()
                    TextBoxColumnCustom.SelectAll()
                    Return False
                End If
            End If
        End If

        ' The size check uses the same OMRPageSurface measurements through the layout item from
        ' CreateMeasurementBubbleGrid, so the limit includes the visual margins around the
        ' bubbles.
        Dim measurementItem As OMRBubbleGridLayoutItem = CreateMeasurementBubbleGrid(preset)
        Dim requiredWidth As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(measurementItem) + OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(measurementItem) + OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(measurementItem)
        Dim requiredHeight As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(measurementItem) + OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(measurementItem) + OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(measurementItem)
        If requiredWidth > 210.0R Then
            validationMessage = Loc("TheBubbleLayoutExceedsTheA4PageWidthReduceQuestionColumnsCol", "The bubble layout exceeds the A4 page width. Reduce question columns, column spacing, answers per question, or bubble spacing.")
            Return False
        End If
        If requiredHeight > 297.0R Then
            validationMessage = Loc("TheBubbleLayoutExceedsTheA4PageHeightReduceQuestionsPerColum", "The bubble layout exceeds the A4 page height. Reduce questions per column or vertical spacing.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Translates the preset into the layout item OMRPageSurface measures. Answer orientation
    ''' Horizontal gives vertically stacked sections and Vertical gives horizontal ones; sections
    ''' are split by rows only with more than one question column; bubble center spacing is diameter
    ''' plus gap, so 4 mm bubbles with a 2.8 mm gap sit 6.8 mm apart; inside labels get the computed
    ''' fitting size, other labels the clamped base size.
    ''' </summary>
    Private Function CreateMeasurementBubbleGrid(preset As OMRBubbleGridPreset) As OMRBubbleGridLayoutItem
        Dim bubbleDiameterMm As Double = OMRBubblePresetSizing.ClampBubbleDiameterMm(preset.BubbleDiameterMm)
        Dim showBubbleLabels As Boolean = preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble
        Dim questionColumnCount As Integer = Math.Max(1, preset.QuestionColumnCount)
        Dim rowsPerQuestionColumn As Integer = OMRBubblePresetLayout.GetRowsPerQuestionColumn(preset)

        Dim item As New OMRBubbleGridLayoutItem With {
            .RowCount = OMRBubblePresetLayout.GetTotalQuestionRows(preset),
            .ColumnCount = Math.Max(1, preset.ColumnCount),
            .SplitMode = If(questionColumnCount > 1, OMRBubbleGridSplitMode.ByRowsPerSection, OMRBubbleGridSplitMode.None),
            .SplitValue = rowsPerQuestionColumn,
            .SectionDirection = If(preset.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal, OMRBubbleGridSectionDirection.Vertical, OMRBubbleGridSectionDirection.Horizontal),
            .SectionGapMm = Math.Max(0.0R, preset.QuestionColumnGapMm),
            .ShowSectionFrames = preset.FrameStyle = OMRBubblePresetFrameStyle.EachQuestionColumn,
            .SectionFrameColorArgb = preset.FrameColorArgb,
            .SectionFrameWidthMm = Math.Max(0.1R, preset.FrameWidthMm),
            .FlowDirection = preset.FlowDirection,
            .HorizontalDirection = preset.HorizontalDirection,
            .VerticalDirection = preset.VerticalDirection,
            .AnswerOrientation = preset.AnswerOrientation,
            .NumberingType = preset.ColumnLabelNumberingType,
            .NumberingMode = OMRBubbleNumberingMode.RepeatPerRow,
            .StartNumber = preset.ColumnLabelStartValue,
            .CustomSequence = preset.ColumnLabelCustomSequence,
            .ShowRowLabels = preset.RowLabelStyle <> OMRBubblePresetRowLabelStyle.None,
            .RowLabelNumberingType = OMRBubbleNumberingType.Custom,
            .RowLabelCustomSequence = OMRBubblePresetLayout.BuildRowLabelCustomSequence(preset),
            .RowLabelPosition = preset.RowLabelPosition,
            .ShowColumnLabels = preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid,
            .ColumnLabelNumberingType = preset.ColumnLabelNumberingType,
            .ColumnLabelStartValue = preset.ColumnLabelStartValue,
            .ColumnLabelCustomSequence = preset.ColumnLabelCustomSequence,
            .ColumnLabelPosition = OMRBubbleColumnLabelPosition.Top,
            .BubbleShape = OMRBubbleShape.Circle,
            .BubbleDiameterMm = bubbleDiameterMm,
            .HorizontalCenterSpacingMm = bubbleDiameterMm + Math.Max(0.0R, preset.HorizontalBubbleGapMm),
            .VerticalCenterSpacingMm = bubbleDiameterMm + Math.Max(0.0R, preset.VerticalBubbleGapMm),
            .BorderWidthMm = OMRBubblePresetSizing.ClampBorderWidthMm(preset.BorderWidthMm),
            .ShowLabels = showBubbleLabels,
            .LabelFontFamily = OMRBubbleTextSizing.NormalizeFontFamilyName(preset.LabelFontFamily),
            .LabelFontSizePt = If(showBubbleLabels, OMRBubblePresetSizing.CalculateInsideLabelFontSizePt(preset), OMRBubblePresetSizing.ClampLabelFontSizePt(preset.LabelFontSizePt)),
            .LabelColorArgb = preset.ColumnLabelTextColorArgb,
            .LabelBold = preset.LabelBold
        }
        Return item
    End Function

    ''' <summary>
    ''' Splits on commas, semicolons and bars, trims each piece and drops empty ones. Example: 'A,
    ''' B;;C| ' yields A, B and C; Nothing yields an empty array.
    ''' </summary>
    Private Shared Function SplitCustomLabels(customSequence As String) As String()
        Dim rawValues As String() = If(customSequence, String.Empty).Split(New Char() {","c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As New List(Of String)()
        For Each rawValue As String In rawValues
            Dim trimmedValue As String = rawValue.Trim()
            If trimmedValue.Length > 0 Then
                result.Add(trimmedValue)
            End If
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Steps back with wrap-around: with three presets, index 0 goes to (0 - 1 + 3) Mod 3 = 2;
    ''' adding Count before Mod keeps the result non-negative. Ignored without a saved file or with
    ''' fewer than two presets.
    ''' </summary>
    Private Sub PreviousPreset_Click(sender As Object, e As EventArgs)
        If Not _hasSavedPresetFile OrElse _presets.Count <= 1 Then
            Return
        End If
        Dim index As Integer = (_currentPresetIndex - 1 + _presets.Count) Mod _presets.Count
        LoadPresetIntoEditor(index)
    End Sub

    Private Sub NextPreset_Click(sender As Object, e As EventArgs)
        If Not _hasSavedPresetFile OrElse _presets.Count <= 1 Then
            Return
        End If
        ' Example: with three presets, index 2 wraps to 0.
        Dim index As Integer = (_currentPresetIndex + 1) Mod _presets.Count
        LoadPresetIntoEditor(index)
    End Sub

    ''' <summary>
    ''' Saves the style currently in the controls as the shared style, whatever the scope radio
    ''' shows, and applies it to General presets in memory. _sharedStyle is replaced only after
    ''' SaveStyle returns, so a failed save leaves the previous shared style in use; only I/O and
    ''' access errors are caught and shown.
    ''' </summary>
    Private Sub SaveSharedStyle_Click(sender As Object, e As EventArgs)
        CommitPendingEditorChanges()
        Dim styleValue As OMRBubbleSharedStyle = BuildSharedStyleFromEditor()
        Try
            OMRBubbleSharedStyleStore.SaveStyle(styleValue)
            _sharedStyle = styleValue
            ApplySharedStyleToPresetCollection()
            LabelStatus.Text = Loc("SharedStyleSavedInJSONForUseWithNewGrids", "Shared style saved in JSON for use with new grids.")
        Catch ioError As IOException
            LabelStatus.Text = Loc("CouldNotSaveSharedStyle", "Could not save shared style: ") & ioError.Message
        Catch accessError As UnauthorizedAccessException
            LabelStatus.Text = Loc("CouldNotSaveSharedStyleAccessDenied", "Could not save shared style: access denied.")
        End Try
        UpdateStyleScopeInfo()
        UpdateAutoInsideTextSizeLabel()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Deletes the current preset from the saved file after a confirmation whose default button is
    ''' No. The other presets are cloned and written, or the file removed when none remain, and the
    ''' list is reloaded so memory matches the store. The new index is the deleted position clamped
    ''' to the end: deleting the third of three selects the second.
    ''' </summary>
    Private Sub DeletePreset_Click(sender As Object, e As EventArgs)
        If _editingExistingBubbleGrid OrElse Not _hasSavedPresetFile OrElse _presets.Count = 0 OrElse _currentPresetIndex < 0 OrElse _currentPresetIndex >= _presets.Count Then
            Return
        End If

        Dim deletedIndex As Integer = _currentPresetIndex
        Dim deletedPresetName As String = _presets(deletedIndex).Name
        Dim message As String = String.Format(CultureInfo.CurrentCulture, Loc("DeleteSelectedPresetConfirmation", "Delete the saved preset '{0}'? This does not delete grids already placed on the page."), deletedPresetName)
        If MessageBox.Show(Me, message, Loc("DeleteGroupPreset", "Delete Preset"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim remainingPresets As New List(Of OMRBubbleGridPreset)()
        For presetIndex As Integer = 0 To _presets.Count - 1
            If presetIndex <> deletedIndex Then
                remainingPresets.Add(_presets(presetIndex).ClonePreset())
            End If
        Next
        Try
            If remainingPresets.Count = 0 Then
                OMRBubbleGridPresetStore.DeleteSavedPresetFile()
                _hasSavedPresetFile = False
            Else
                OMRBubbleGridPresetStore.SavePresets(remainingPresets)
                _hasSavedPresetFile = True
            End If
            Dim reloadedPresets As List(Of OMRBubbleGridPreset) = OMRBubbleGridPresetStore.LoadPresets()
            _presets.Clear()
            _presets.AddRange(reloadedPresets)
            ApplySharedStyleToPresetCollection()
            ' With an empty reloaded list this is -1, and LoadPresetIntoEditor then returns
            ' without touching the controls.
            _currentPresetIndex = Math.Min(deletedIndex, _presets.Count - 1)
            LoadPresetIntoEditor(_currentPresetIndex)
            LabelStatus.Text = Loc("SelectedGroupPresetDeleted", "Selected saved group preset deleted.")
        Catch ioError As IOException
            LabelStatus.Text = Loc("CouldNotDeleteGroupPreset", "Could not delete group preset: ") & ioError.Message
        Catch accessError As UnauthorizedAccessException
            LabelStatus.Text = Loc("CouldNotDeleteGroupPresetAccessDenied", "Could not delete group preset: access denied.")
        End Try
        UpdateNavigationText()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Validates and stores the edited preset. Without a saved file the list is reset to this
    ''' preset alone; otherwise a preset with the same name, ignoring case, is replaced, or the
    ''' preset is appended. For General scope the shared style is rebuilt and saved first; the list
    ''' is then written, reloaded, given the shared style again, and the saved preset reselected by
    ''' name.
    ''' </summary>
    Private Sub SavePreset_Click(sender As Object, e As EventArgs)
        CommitPendingEditorChanges()
        Dim preset As OMRBubbleGridPreset = BuildPresetFromEditor()

        Dim validationMessage As String = String.Empty
        If Not ValidatePresetForSaveOrDraw(preset, validationMessage) Then
            LabelStatus.Text = validationMessage
            Return
        End If

        If Not _hasSavedPresetFile Then
            _presets.Clear()
            _presets.Add(preset)
            _currentPresetIndex = 0
        Else
            Dim foundIndex As Integer = -1
            For presetIndex As Integer = 0 To _presets.Count - 1
                If String.Equals(_presets(presetIndex).Name, preset.Name, StringComparison.OrdinalIgnoreCase) Then
                    foundIndex = presetIndex
                    Exit For
                End If
            Next
            If foundIndex >= 0 Then
                _presets(foundIndex) = preset
                _currentPresetIndex = foundIndex
            Else
                _presets.Add(preset)
                _currentPresetIndex = _presets.Count - 1
            End If
        End If

        Try
            ' The style is saved before the presets; if it throws, the catch reports the error and
            ' the preset file is not written, though the in-memory list already holds the change.
            If preset.StyleScope = OMRBubbleStyleScope.General Then
                _sharedStyle = BuildSharedStyleFromEditor()
                ApplySharedStyleToPresetCollection()
                OMRBubbleSharedStyleStore.SaveStyle(_sharedStyle)
            End If
            ' _hasSavedPresetFile becomes True only after SavePresets returns.
            OMRBubbleGridPresetStore.SavePresets(_presets)
            _hasSavedPresetFile = True
            Dim presetName As String = preset.Name
            Dim reloadedPresets As List(Of OMRBubbleGridPreset) = OMRBubbleGridPresetStore.LoadPresets()
            _presets.Clear()
            For Each reloadedPreset As OMRBubbleGridPreset In reloadedPresets
                If reloadedPreset.StyleScope = OMRBubbleStyleScope.General Then
                    _sharedStyle.ApplyToPreset(reloadedPreset)
                End If
                _presets.Add(reloadedPreset)
            Next
            ' Searching by name rather than reusing the index keeps the selection on the saved
            ' preset whatever order LoadPresets returns; index 0 is used if the name is not found.
            Dim selectedIndex As Integer = 0
            For presetIndex As Integer = 0 To _presets.Count - 1
                If String.Equals(_presets(presetIndex).Name, presetName, StringComparison.OrdinalIgnoreCase) Then
                    selectedIndex = presetIndex
                    Exit For
                End If
            Next
            _currentPresetIndex = selectedIndex
            LoadPresetIntoEditor(_currentPresetIndex)
            LabelStatus.Text = Loc("GroupPresetSavedAndReloadedSuccessfully", "Group preset saved and reloaded successfully.")
        Catch ioError As IOException
            LabelStatus.Text = Loc("CouldNotSaveGroupPreset", "Could not save group preset: ") & ioError.Message
        Catch accessError As UnauthorizedAccessException
            LabelStatus.Text = Loc("CouldNotSaveGroupPresetAccessDenied", "Could not save group preset: access denied.")
        End Try

        UpdateNavigationText()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Validates like save, then returns a clone through RequestedPreset; setting DialogResult to
    ''' OK and closing ends ShowDialog for the caller. On failure the form stays open with the
    ''' message in the status label.
    ''' </summary>
    Private Sub DrawOnPage_Click(sender As Object, e As EventArgs)
        CommitPendingEditorChanges()
        Dim preset As OMRBubbleGridPreset = BuildPresetFromEditor()

        Dim validationMessage As String = String.Empty
        If Not ValidatePresetForSaveOrDraw(preset, validationMessage) Then
            LabelStatus.Text = validationMessage
            Return
        End If

        _requestedPreset = preset.ClonePreset()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub BubbleFillColor_Click(sender As Object, e As EventArgs)
        _bubbleFillColor = ChooseColor(_bubbleFillColor)
        UpdateColorButtonVisuals()
        ' ChooseColor returns the old color on cancel, so this handler runs even then and, in
        ' General scope, saves the unchanged style again.
        SharedStyleValueChanged(sender, e)
    End Sub

    Private Sub BubbleBorderColor_Click(sender As Object, e As EventArgs)
        _bubbleBorderColor = ChooseColor(_bubbleBorderColor)
        UpdateColorButtonVisuals()
        SharedStyleValueChanged(sender, e)
    End Sub

    Private Sub RowTextColor_Click(sender As Object, e As EventArgs)
        _rowTextColor = ChooseColor(_rowTextColor)
        UpdateColorButtonVisuals()
        SharedStyleValueChanged(sender, e)
    End Sub

    Private Sub ColumnTextColor_Click(sender As Object, e As EventArgs)
        _columnTextColor = ChooseColor(_columnTextColor)
        UpdateColorButtonVisuals()
        SharedStyleValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' The frame color is a preset value, so it marks the preset modified instead of going through
    ''' the shared style handler.
    ''' </summary>
    Private Sub FrameColor_Click(sender As Object, e As EventArgs)
        _frameColor = ChooseColor(_frameColor)
        UpdateColorButtonVisuals()
        EditorValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Returns the picked color, or the given one when the dialog is cancelled; Using disposes the
    ''' dialog either way.
    ''' </summary>
    Private Function ChooseColor(currentColor As Color) As Color
        Using dialog As New ColorDialog()
            dialog.Color = currentColor
            dialog.FullOpen = True
            dialog.AnyColor = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Return dialog.Color
            End If
        End Using
        Return currentColor
    End Function

    ''' <summary>
    ''' Refreshes all five color buttons, including the frame button, after any load or color
    ''' change.
    ''' </summary>
    Private Sub UpdateColorButtonVisuals()
        ApplyColorButtonVisual(ButtonBubbleFillColor, _bubbleFillColor)
        ApplyColorButtonVisual(ButtonBubbleBorderColor, _bubbleBorderColor)
        ApplyColorButtonVisual(ButtonFrameColor, _frameColor)
        ApplyColorButtonVisual(ButtonRowTextColor, _rowTextColor)
        ApplyColorButtonVisual(ButtonColumnTextColor, _columnTextColor)
    End Sub

    ''' <summary>
    ''' Picks readable caption text from perceived brightness using the common 0.299/0.587/0.114
    ''' weights. Example: pure red gives 255 × 0.299 ≈ 76, below 145, so white text; pure white
    ''' gives 255 and black text.
    ''' </summary>
    Private Shared Sub ApplyColorButtonVisual(button As Button, colorValue As Color)
        button.BackColor = colorValue
        Dim luminance As Double = colorValue.R * 0.299R + colorValue.G * 0.587R + colorValue.B * 0.114R
        button.ForeColor = If(luminance < 145.0R, Color.White, Color.Black)
    End Sub

    ''' <summary>
    ''' Shows the font size inside-bubble labels will really get. It builds a full preset to ask the
    ''' sizing rules for the requested, maximum and effective sizes; the 0.01 tolerance keeps
    ''' rounding noise from being reported as a limit. Example: 8 pt requested with 6.5 pt effective
    ''' shows '6.5 pt (automatically limited)'.
    ''' </summary>
    Private Sub UpdateAutoInsideTextSizeLabel()
        If ComboColumnLabelPlacement.SelectedItem Is Nothing Then
            LabelAutoInsideTextSize.Text = "—"
            Return
        End If
        ' Any other placement has no inside label, so there is no size limit to show.
        If CInt(GetSelectedOptionValue(ComboColumnLabelPlacement)) <> CInt(OMRBubblePresetColumnLabelPlacement.InsideBubble) Then
            LabelAutoInsideTextSize.Text = Loc("NoInsideLabelLimit", "No inside-label limit")
            Return
        End If
        Dim preset As OMRBubbleGridPreset = BuildPresetFromEditor()
        Dim requestedFontSize As Double = OMRBubblePresetSizing.ClampLabelFontSizePt(preset.LabelFontSizePt)
        Dim maximumFontSize As Double = OMRBubblePresetSizing.CalculateMaximumInsideLabelFontSizePt(preset)
        Dim effectiveFontSize As Double = OMRBubblePresetSizing.CalculateInsideLabelFontSizePt(preset)
        If maximumFontSize < 4.0R Then
            LabelAutoInsideTextSize.Text = Loc("TextIsTooLongForTheBubble", "Text is too long for the bubble")
        ElseIf effectiveFontSize + 0.01R < requestedFontSize Then
            LabelAutoInsideTextSize.Text = effectiveFontSize.ToString("0.0") & Loc("PtAutomaticallyLimited", " pt (automatically limited)")
        Else
            LabelAutoInsideTextSize.Text = effectiveFontSize.ToString("0.0") & Loc("Pt", " pt")
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to shared-style controls. When editing an existing grid it only reports a
    ''' local edit; in General scope it rebuilds the shared style, applies it to General presets and
    ''' saves it at once, so each spinner step writes the style file; in Custom scope it only
    ''' reports the change.
    ''' </summary>
    Private Sub SharedStyleValueChanged(sender As Object, e As EventArgs)
        If _loadingPreset Then
            Return
        End If

        If _editingExistingBubbleGrid Then
            LabelStatus.Text = Loc("OnlyThisObjectSStyleWasEditedSharedStyleRemainsUnchanged", "Only this object's style was edited; shared style remains unchanged.")
        ElseIf GetCurrentStyleScope() = OMRBubbleStyleScope.General Then
            _sharedStyle = BuildSharedStyleFromEditor()
            ApplySharedStyleToPresetCollection()
            Try
                OMRBubbleSharedStyleStore.SaveStyle(_sharedStyle)
                LabelStatus.Text = Loc("GeneralStyleSavedAutomaticallyAndWillApplyToGeneralGroups", "General style saved automatically and will apply to General groups.")
            Catch ioError As IOException
                LabelStatus.Text = Loc("UnableToAutoSaveGeneralStyle", "Unable to auto-save General style: ") & ioError.Message
            Catch accessError As UnauthorizedAccessException
                LabelStatus.Text = Loc("UnableToAutoSaveGeneralStyleAccessDenied", "Unable to auto-save General style: access denied.")
            End Try
        Else
            LabelStatus.Text = Loc("CustomStyleChangedOtherGroupsWillNotBeAffected", "Custom style changed; other groups will not be affected.")
        End If

        UpdateConditionalEditorState()
        UpdateStyleScopeInfo()
        UpdateAutoInsideTextSizeLabel()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Vertical when its radio is checked; every other state, including both unchecked, counts as
    ''' Horizontal.
    ''' </summary>
    Private Function GetCurrentAnswerOrientation() As OMRBubbleAnswerOrientation
        If RadioAnswerVertical.Checked Then
            Return OMRBubbleAnswerOrientation.Vertical
        End If
        Return OMRBubbleAnswerOrientation.Horizontal
    End Function

    ''' <summary>
    ''' A radio switch raises CheckedChanged on both buttons; acting only for the newly checked one
    ''' avoids doing the work twice.
    ''' </summary>
    Private Sub AnswerOrientation_CheckedChanged(sender As Object, e As EventArgs)
        If _loadingPreset Then
            Return
        End If

        Dim radioButton As RadioButton = TryCast(sender, RadioButton)
        If radioButton Is Nothing OrElse Not radioButton.Checked Then
            Return
        End If

        UpdateConditionalEditorState()
        EditorValueChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Custom only when its radio is checked; otherwise General.
    ''' </summary>
    Private Function GetCurrentStyleScope() As OMRBubbleStyleScope
        If RadioStyleCustom.Checked Then
            Return OMRBubbleStyleScope.Custom
        End If
        Return OMRBubbleStyleScope.General
    End Function

    ''' <summary>
    ''' Switching to General reloads the shared style into the controls, replacing any custom values
    ''' shown; switching to Custom keeps the current values as the starting point for this preset.
    ''' As with orientation, only the radio that became checked is handled.
    ''' </summary>
    Private Sub StyleScope_CheckedChanged(sender As Object, e As EventArgs)
        If _loadingPreset Then
            Return
        End If

        Dim radioButton As RadioButton = TryCast(sender, RadioButton)
        If radioButton Is Nothing OrElse Not radioButton.Checked Then
            Return
        End If

        If GetCurrentStyleScope() = OMRBubbleStyleScope.General Then
            LoadSharedStyleIntoEditor()
            LabelStatus.Text = Loc("GeneralStyleChangesWillApplyToGeneralBubbleGroups", "General style: changes will apply to General bubble groups.")
        Else
            LabelStatus.Text = Loc("CustomStyleChangesRemainInThisGroupOnly", "Custom style: changes remain in this group only.")
        End If
        UpdateStyleScopeInfo()
        UpdateAutoInsideTextSizeLabel()
        PanelPreview.Invalidate()
    End Sub

    Private Sub UpdateStyleScopeInfo()
        If GetCurrentStyleScope() = OMRBubbleStyleScope.Custom Then
            LabelStyleScopeInfo.Text = Loc("CustomColorSizeFontAndThicknessApplyOnlyToThisGroup", "Custom: color, size, font and thickness apply only to this group.")
        Else
            LabelStyleScopeInfo.Text = Loc("GeneralStyleChangesAreSavedForUseWithNewBubbleGrids", "General: style changes are saved for use with new bubble grids.")
        End If
    End Sub

    ''' <summary>
    ''' Common handler for layout and label edits: sets a status message that depends on the mode,
    ''' refreshes enabled states and the inside-size label, and repaints.
    ''' </summary>
    Private Sub EditorValueChanged(sender As Object, e As EventArgs)
        If _loadingPreset Then
            Return
        End If
        If _editingExistingBubbleGrid Then
            LabelStatus.Text = Loc("EditedClickApplyChangesToUpdateTheCurrentObject", "Edited — click Apply Changes to update the current object.")
        Else
            LabelStatus.Text = Loc("GroupPresetModifiedClickSaveGroupPresetToKeepIt", "Group preset modified — click Save Group Preset to keep it.")
        End If
        UpdateConditionalEditorState()
        UpdateAutoInsideTextSizeLabel()
        PanelPreview.Invalidate()
    End Sub

    ''' <summary>
    ''' Each repaint builds a fresh preset from the controls, so the preview reflects unsaved edits.
    ''' A panel of 20 pixels or less in either direction, or bounds that small after the 12 by 14
    ''' pixel inset, is left blank.
    ''' </summary>
    Private Sub PanelPreview_Paint(sender As Object, e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        e.Graphics.Clear(Color.White)

        If PanelPreview.ClientSize.Width <= 20 OrElse PanelPreview.ClientSize.Height <= 20 Then
            Return
        End If
        Dim preset As OMRBubbleGridPreset = BuildPresetFromEditor()
        Dim bounds As Rectangle = Rectangle.Inflate(PanelPreview.ClientRectangle, -12, -14)
        If bounds.Width <= 20 OrElse bounds.Height <= 20 Then
            Return
        End If
        DrawPreviewGrid(e.Graphics, bounds, preset)
    End Sub

    ''' <summary>
    ''' Draws a scaled picture of the grid. It sizes one question column in millimetres, adds the
    ''' visual margins from the same measurement used by validation, and scales everything to fit
    ''' the bounds; then for each question column it draws the frame, bubbles, inside labels,
    ''' question numbers and above-grid labels, and finally a flow caption at the bottom right.
    ''' </summary>
    Private Sub DrawPreviewGrid(graphicsValue As Graphics, bounds As Rectangle, preset As OMRBubbleGridPreset)
        If preset Is Nothing Then
            Return
        End If

        ' Question columns are the normalized ranges; each range's length gives that column's row
        ' count, and the longest one sizes the layout.
        Dim ranges As List(Of OMRBubblePresetQuestionRange) = OMRBubblePresetLayout.GetNormalizedRanges(preset)
        Dim questionColumnCount As Integer = Math.Max(1, ranges.Count)
        Dim answerColumnCount As Integer = Math.Max(1, preset.ColumnCount)
        Dim bubbleDiameterMm As Double = OMRBubblePresetSizing.ClampBubbleDiameterMm(preset.BubbleDiameterMm)
        Dim columnSpacingMm As Double = bubbleDiameterMm + Math.Max(0.0R, preset.HorizontalBubbleGapMm)
        Dim rowSpacingMm As Double = bubbleDiameterMm + Math.Max(0.0R, preset.VerticalBubbleGapMm)
        Dim maximumQuestionRowsPerColumn As Integer = 1
        Dim totalQuestionRows As Integer = 0
        For Each range As OMRBubblePresetQuestionRange In ranges
            Dim rangeLength As Integer = Math.Max(1, OMRBubblePresetLayout.GetRangeLength(range))
            maximumQuestionRowsPerColumn = Math.Max(maximumQuestionRowsPerColumn, rangeLength)
            totalQuestionRows += rangeLength
        Next

        ' Step sizes depend on orientation: in Vertical, questions advance along X and answers
        ' along Y; in Horizontal, answers run along X. Example with 5 answers, a longest column of
        ' 10 questions, 4 mm bubbles and gaps 2.8 and 2.3: spacings are 6.8 and 6.3, so Horizontal
        ' gives a column 4 + 4 × 6.8 = 31.2 mm wide and 4 + 9 × 6.3 = 60.7 mm tall.
        Dim questionColumnStepMm As Double = If(preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical,
            bubbleDiameterMm + Math.Max(0, maximumQuestionRowsPerColumn - 1) * rowSpacingMm,
            bubbleDiameterMm + Math.Max(0, answerColumnCount - 1) * columnSpacingMm)
        Dim answerRowStepMm As Double = If(preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical,
            bubbleDiameterMm + Math.Max(0, answerColumnCount - 1) * columnSpacingMm,
            bubbleDiameterMm + Math.Max(0, maximumQuestionRowsPerColumn - 1) * rowSpacingMm)
        Dim measurementItem As OMRBubbleGridLayoutItem = CreateMeasurementBubbleGrid(preset)
        Dim leftVisualMarginMm As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(measurementItem)
        Dim rightVisualMarginMm As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(measurementItem)
        Dim topVisualMarginMm As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(measurementItem)
        Dim bottomVisualMarginMm As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(measurementItem)
        Dim questionGapMm As Double = Math.Max(0.0R, preset.QuestionColumnGapMm)
        Dim totalWidthMm As Double
        Dim totalHeightMm As Double

        ' Vertical stacks question columns top to bottom and Horizontal places them side by side;
        ' between columns each adds both margins plus the column gap. Continuing the example with
        ' two columns, a 5 mm gap and margins ignored, the width is 2 × 31.2 + 5 = 67.4 mm.
        If preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
            totalWidthMm = questionColumnStepMm + leftVisualMarginMm + rightVisualMarginMm
            totalHeightMm = questionColumnCount * answerRowStepMm + (questionColumnCount - 1) * (topVisualMarginMm + bottomVisualMarginMm + questionGapMm) + topVisualMarginMm + bottomVisualMarginMm
        Else
            totalWidthMm = questionColumnCount * questionColumnStepMm + (questionColumnCount - 1) * (leftVisualMarginMm + rightVisualMarginMm + questionGapMm) + leftVisualMarginMm + rightVisualMarginMm
            totalHeightMm = answerRowStepMm + topVisualMarginMm + bottomVisualMarginMm
        End If

        ' The bottom 20 pixels are kept for the flow caption. The scale is pixels per millimetre,
        ' the smaller of the two fits: in a 300 × 200 pixel area, 300 / 67.4 ≈ 4.45 and 180 / 60.7
        ' ≈ 2.97, so 2.97 is used.
        Dim availableHeight As Integer = Math.Max(20, bounds.Height - 20)
        Dim scaleFactor As Double = Math.Min(bounds.Width / Math.Max(1.0R, totalWidthMm), availableHeight / Math.Max(1.0R, totalHeightMm))

        ' A floor of 0.25 pixel per millimetre; grids that would need a smaller scale are drawn at
        ' this scale and extend past the bounds.
        scaleFactor = Math.Max(0.25R, scaleFactor)

        Dim totalWidthPreview As Single = CSng(totalWidthMm * scaleFactor)
        Dim totalHeightPreview As Single = CSng(totalHeightMm * scaleFactor)
        ' Centers the drawing when it is smaller than the space; when larger, it starts at the
        ' top-left edge.
        Dim startX As Single = bounds.Left + Math.Max(0.0F, (bounds.Width - totalWidthPreview) / 2.0F)
        Dim startY As Single = bounds.Top + Math.Max(0.0F, (availableHeight - totalHeightPreview) / 2.0F)
        Dim firstColumnOriginX As Single = startX + CSng(leftVisualMarginMm * scaleFactor)
        Dim firstColumnOriginY As Single = startY + CSng(topVisualMarginMm * scaleFactor)
        Dim bubbleDiameter As Single = CSng(bubbleDiameterMm * scaleFactor)
        Dim bubbleRadius As Single = bubbleDiameter / 2.0F
        Dim columnStep As Single = CSng(columnSpacingMm * scaleFactor)
        Dim rowStep As Single = CSng(rowSpacingMm * scaleFactor)
        Dim borderThickness As Double = OMRBubblePresetSizing.ClampBorderWidthMm(preset.BorderWidthMm)
        ' Border and frame pens are at least one pixel wide, so thin lines stay visible at small
        ' scales.
        Dim borderPenWidth As Single = Math.Max(1.0F, CSng(borderThickness * scaleFactor))
        Dim frameEnabled As Boolean = preset.FrameStyle = OMRBubblePresetFrameStyle.EachQuestionColumn
        Dim framePreviewWidthMm As Double = Math.Max(0.1R, Math.Min(2.0R, preset.FrameWidthMm))
        Dim framePenWidth As Single = Math.Max(1.0F, CSng(framePreviewWidthMm * scaleFactor))
        ' Frame padding is twice the frame width plus 0.4 mm, at least 1 mm, and zero without
        ' frames: 0.25 mm frames give 0.9, raised to 1 mm. The label gap is twice the border width
        ' plus 0.8 mm, at least 1.5: a 0.6 mm border gives 2.0 mm.
        Dim framePaddingMm As Double = If(frameEnabled, Math.Max(1.0R, framePreviewWidthMm * 2.0R + 0.4R), 0.0R)
        Dim labelGapMm As Double = Math.Max(1.5R, borderThickness * 2.0R + 0.8R)
        Dim labelFontSizePt As Double = If(preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble, OMRBubblePresetSizing.CalculateInsideLabelFontSizePt(preset), OMRBubblePresetSizing.ClampLabelFontSizePt(preset.LabelFontSizePt))
        ' Points to millimetres at 25.4 mm per 72 pt: 8 pt is about 2.82 mm, then scaled into a
        ' pixel-unit font size of at least 1.
        Dim labelFontSizeMm As Double = labelFontSizePt * 25.4R / 72.0R
        Dim previewLabelFontSize As Single = Math.Max(1.0F, CSng(labelFontSizeMm * scaleFactor))
        ' Pixel offsets between successive question columns, including both margins and the gap.
        Dim questionColumnWidthWithMargins As Single = CSng((questionColumnStepMm + leftVisualMarginMm + rightVisualMarginMm + questionGapMm) * scaleFactor)
        Dim questionColumnHeightWithMargins As Single = CSng((answerRowStepMm + topVisualMarginMm + bottomVisualMarginMm + questionGapMm) * scaleFactor)
        Dim rowLabels As List(Of String) = OMRBubblePresetLayout.BuildRowLabelSequence(preset)

        ' Nested Using blocks dispose every brush, pen and the font after drawing, even if drawing
        ' throws.
        Using fillBrush As New SolidBrush(Color.FromArgb(preset.BubbleFillColorArgb))
            Using borderPen As New Pen(Color.FromArgb(preset.BubbleBorderColorArgb), borderPenWidth)
                Using framePen As New Pen(Color.FromArgb(preset.FrameColorArgb), framePenWidth)
                    Using rowTextBrush As New SolidBrush(Color.FromArgb(preset.RowLabelTextColorArgb))
                        Using columnTextBrush As New SolidBrush(Color.FromArgb(preset.ColumnLabelTextColorArgb))
                            Using columnFont As New Font(OMRBubbleTextSizing.NormalizeFontFamilyName(preset.LabelFontFamily), previewLabelFontSize, If(preset.LabelBold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.Pixel)
                                Dim absoluteQuestionRow As Integer = 0
                                For questionBlockIndex As Integer = 0 To questionColumnCount - 1
                                    Dim rowsInCurrentQuestionColumn As Integer = Math.Max(1, OMRBubblePresetLayout.GetRangeLength(ranges(questionBlockIndex)))
                                    Dim questionColumnBaseX As Single = firstColumnOriginX
                                    Dim questionColumnBaseY As Single = firstColumnOriginY
                                    ' In Horizontal orientation, RightToLeft mirrors the column
                                    ' order, so with three columns block 0 is drawn at visual
                                    ' position 2.
                                    If preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                                        questionColumnBaseY += questionBlockIndex * questionColumnHeightWithMargins
                                    Else
                                        Dim visualQuestionColumnIndex As Integer = If(preset.HorizontalDirection = OMRBubbleHorizontalDirection.RightToLeft, questionColumnCount - 1 - questionBlockIndex, questionBlockIndex)
                                        questionColumnBaseX += visualQuestionColumnIndex * questionColumnWidthWithMargins
                                    End If

                                    ' Each column's frame and label offsets use its own row count,
                                    ' which can be shorter than the longest column used for the
                                    ' overall layout.
                                    Dim currentQuestionColumnWidthMm As Double = If(preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical,
                                        bubbleDiameterMm + Math.Max(0, rowsInCurrentQuestionColumn - 1) * rowSpacingMm,
                                        questionColumnStepMm)
                                    Dim currentQuestionColumnHeightMm As Double = If(preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical,
                                        answerRowStepMm,
                                        bubbleDiameterMm + Math.Max(0, rowsInCurrentQuestionColumn - 1) * rowSpacingMm)

                                    ' The frame surrounds the column with the padding added on
                                    ' every side.
                                    If frameEnabled Then
                                        graphicsValue.DrawRectangle(framePen, questionColumnBaseX - CSng(framePaddingMm * scaleFactor), questionColumnBaseY - CSng(framePaddingMm * scaleFactor), CSng((currentQuestionColumnWidthMm + framePaddingMm * 2.0R) * scaleFactor), CSng((currentQuestionColumnHeightMm + framePaddingMm * 2.0R) * scaleFactor))
                                    End If

                                    For rowWithinQuestion As Integer = 0 To rowsInCurrentQuestionColumn - 1
                                        Dim globalQuestionRowIndex As Integer = absoluteQuestionRow + rowWithinQuestion
                                        For colIndex As Integer = 0 To answerColumnCount - 1
                                            Dim bubbleCenterX As Single
                                            Dim bubbleCenterY As Single
                                            If preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                                                bubbleCenterX = questionColumnBaseX + bubbleRadius + rowWithinQuestion * rowStep
                                                bubbleCenterY = questionColumnBaseY + bubbleRadius + colIndex * columnStep
                                            Else
                                                bubbleCenterX = questionColumnBaseX + bubbleRadius + colIndex * columnStep
                                                bubbleCenterY = questionColumnBaseY + bubbleRadius + rowWithinQuestion * rowStep
                                            End If
                                            Dim bubbleRectangle As New RectangleF(bubbleCenterX - bubbleRadius, bubbleCenterY - bubbleRadius, bubbleDiameter, bubbleDiameter)
                                            graphicsValue.FillEllipse(fillBrush, bubbleRectangle)
                                            graphicsValue.DrawEllipse(borderPen, bubbleRectangle)

                                            If preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.InsideBubble Then
                                                ' Answer labels follow HorizontalDirection: with
                                                ' RightToLeft and 5 answers, the first drawn bubble
                                                ' shows the label for index 4.
                                                Dim visualAnswerColumnIndex As Integer = If(preset.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, colIndex, answerColumnCount - 1 - colIndex)
                                                Dim insideLabel As String = OMRBubblePresetSizing.GetPresetColumnLabelText(preset, visualAnswerColumnIndex)
                                                DrawCenteredPreviewText(graphicsValue, insideLabel, columnFont, columnTextBrush, bubbleCenterX, bubbleCenterY)
                                            End If
                                        Next

                                        If preset.RowLabelStyle <> OMRBubblePresetRowLabelStyle.None Then
                                            ' Question numbers run across all columns; BottomToTop
                                            ' reverses them over the total, so with 40 rows the
                                            ' first drawn row shows the label at index 39. An
                                            ' index outside the label list draws an empty string.
                                            Dim visualRowLabelIndex As Integer = If(preset.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom, globalQuestionRowIndex, totalQuestionRows - 1 - globalQuestionRowIndex)
                                            Dim rowLabel As String = String.Empty
                                            If visualRowLabelIndex >= 0 AndAlso visualRowLabelIndex < rowLabels.Count Then
                                                rowLabel = rowLabels(visualRowLabelIndex)
                                            End If
                                            ' In Vertical orientation question numbers go above or
                                            ' below the column, Right meaning below; in Horizontal
                                            ' they go left or right of each row, with left labels
                                            ' right-aligned against the gap.
                                            If preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                                                Dim rowLabelCenterX As Single = questionColumnBaseX + bubbleRadius + rowWithinQuestion * rowStep
                                                Dim rowLabelCenterY As Single
                                                If preset.RowLabelPosition = OMRBubbleRowLabelPosition.Right Then
                                                    rowLabelCenterY = questionColumnBaseY + CSng(currentQuestionColumnHeightMm * scaleFactor) + CSng((framePaddingMm + labelGapMm + labelFontSizeMm * 0.5R) * scaleFactor)
                                                Else
                                                    rowLabelCenterY = questionColumnBaseY - CSng((framePaddingMm + labelGapMm + labelFontSizeMm * 0.5R) * scaleFactor)
                                                End If
                                                DrawCenteredPreviewText(graphicsValue, rowLabel, columnFont, rowTextBrush, rowLabelCenterX, rowLabelCenterY)
                                            Else
                                                Dim rowLabelSize As SizeF = graphicsValue.MeasureString(rowLabel, columnFont)
                                                Dim rowLabelY As Single = questionColumnBaseY + bubbleRadius + rowWithinQuestion * rowStep
                                                Dim rowLabelX As Single
                                                If preset.RowLabelPosition = OMRBubbleRowLabelPosition.Right Then
                                                    rowLabelX = questionColumnBaseX + CSng(currentQuestionColumnWidthMm * scaleFactor) + CSng((framePaddingMm + labelGapMm) * scaleFactor)
                                                Else
                                                    rowLabelX = questionColumnBaseX - CSng((framePaddingMm + labelGapMm) * scaleFactor) - rowLabelSize.Width
                                                End If
                                                graphicsValue.DrawString(rowLabel, columnFont, rowTextBrush, rowLabelX, rowLabelY - rowLabelSize.Height / 2.0F)
                                            End If
                                        End If
                                    Next

                                    ' Above-grid labels are drawn once per question column: left
                                    ' of the answers in Vertical orientation, above them in
                                    ' Horizontal.
                                    If preset.ColumnLabelPlacement = OMRBubblePresetColumnLabelPlacement.AboveGrid Then
                                        If preset.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                                            Dim columnLabelX As Single = questionColumnBaseX - CSng((framePaddingMm + labelGapMm) * scaleFactor)
                                            For colIndex As Integer = 0 To answerColumnCount - 1
                                                Dim visualAnswerColumnIndex As Integer = If(preset.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, colIndex, answerColumnCount - 1 - colIndex)
                                                Dim columnLabel As String = OMRBubblePresetSizing.GetPresetColumnLabelText(preset, visualAnswerColumnIndex)
                                                Dim bubbleCenterY As Single = questionColumnBaseY + bubbleRadius + colIndex * columnStep
                                                Dim columnLabelSize As SizeF = graphicsValue.MeasureString(columnLabel, columnFont)
                                                graphicsValue.DrawString(columnLabel, columnFont, columnTextBrush, columnLabelX - columnLabelSize.Width, bubbleCenterY - columnLabelSize.Height / 2.0F)
                                            Next
                                        Else
                                            For colIndex As Integer = 0 To answerColumnCount - 1
                                                Dim visualAnswerColumnIndex As Integer = If(preset.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, colIndex, answerColumnCount - 1 - colIndex)
                                                Dim columnLabel As String = OMRBubblePresetSizing.GetPresetColumnLabelText(preset, visualAnswerColumnIndex)
                                                Dim bubbleCenterX As Single = questionColumnBaseX + bubbleRadius + colIndex * columnStep
                                                Dim bubbleCenterY As Single = questionColumnBaseY - CSng((framePaddingMm + labelGapMm + labelFontSizeMm * 0.5R) * scaleFactor)
                                                DrawCenteredPreviewText(graphicsValue, columnLabel, columnFont, columnTextBrush, bubbleCenterX, bubbleCenterY)
                                            Next
                                        End If
                                    End If

                                    ' Carries the running question index into the next column so
                                    ' numbering continues across columns.
                                    absoluteQuestionRow += rowsInCurrentQuestionColumn
                                Next
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using

        ' Drawn with the form font in the reserved 18-pixel strip at the bottom right of the
        ' bounds.
        Dim statusText As String = If(preset.FlowDirection = OMRBubbleFlowDirection.AcrossThenDown, Loc("AcrossRowThenDown", "Across row → then down"), Loc("DownThenAcrossColumns2", "Down → then across columns"))
        TextRenderer.DrawText(graphicsValue, statusText, Font, New Rectangle(bounds.Left, bounds.Bottom - 18, bounds.Width, 18), Color.FromArgb(90, 98, 105), TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>
    ''' Centers text on a point using its measured box; MeasureString includes some padding, so the
    ''' center is that of the padded box.
    ''' </summary>
    Private Shared Sub DrawCenteredPreviewText(graphicsValue As Graphics, textValue As String, fontValue As Font, brushValue As Brush, centerX As Single, centerY As Single)
        Dim textSize As SizeF = graphicsValue.MeasureString(textValue, fontValue)
        graphicsValue.DrawString(textValue, fontValue, brushValue, centerX - textSize.Width / 2.0F, centerY - textSize.Height / 2.0F)
    End Sub

    ''' <summary>
    ''' Returns the custom label at the index, or '?' when the sequence has fewer entries. Example:
    ''' 'A,B' at index 2 gives '?'.
    ''' </summary>
    Private Shared Function GetPreviewCustomLabel(customSequence As String, index As Integer) As String
        Dim values As String() = SplitCustomLabels(customSequence)
        If index >= 0 AndAlso index < values.Length Then
            Return values(index)
        End If
        Return "?"
    End Function

    ''' <summary>
    ''' Combo item pairing display text with a value; the ComboBox shows ToString, which returns the
    ''' text, while code reads Value.
    ''' </summary>
    Private NotInheritable Class PresetOption
        Private _DisplayText As String
        Private _Value As Object

        Public Sub New(displayText As String, value As Object)
            _DisplayText = displayText
            _Value = value
        End Sub

        Public ReadOnly Property DisplayText As String
            Get
                Return _DisplayText
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

End Class
