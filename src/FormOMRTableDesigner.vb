' Runs a modal designer where the user sets up a table (grid size, orientation, cell order, size
' in millimetres, lines, fill, text style and per-cell text) and hands the result back as an
' OMRTableLayoutItem through RequestedTableTemplate. CreateTableTemplateFromControls and
' LoadTableIntoControls convert between the controls and a template, and both edit mode and
' presets go through that pair. Cell text moves between grid shapes as a flat list in fill order
' via CaptureSequentialCellTexts and ApplySequentialCellTexts. Programmatic updates raise
' _suppressControlEvents so change handlers don't rebuild the grid or drop the bubble-grid match
' mid-update. Presets are a name-keyed list saved as JSON under local application data.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' The caller reads RequestedTableTemplate and RequestedBubbleGridMatchId after the form closes
''' with DialogResult.OK. When it is closed through Cancel, RequestedTableTemplate stays Nothing,
''' because only ButtonDrawOnPage_Click assigns it.
''' </summary>
Public NotInheritable Class FormOMRTableDesigner
    Inherits Form

    ''' <summary>
    ''' Subfolder of the user's local application data folder that holds the preset file;
    ''' GetPresetFilePath joins it with PresetFileName.
    ''' </summary>
    Private Const PresetDirectoryName As String = "OMRSheetDesigner"
    Private Const PresetFileName As String = "TablePresets.json"

    ''' <summary>
    ''' The presets combo holds preset names only. GetSelectedPresetRecord maps the selected name
    ''' back to a record, so names act as the key into _presets.
    ''' </summary>
    Private ReadOnly ComboPreset As New ComboBox()
    Private ReadOnly ButtonPresetNew As New Button()
    Private ReadOnly ButtonPresetSave As New Button()
    Private ReadOnly ButtonPresetSaveAs As New Button()
    Private ReadOnly ButtonPresetDelete As New Button()

    Private ReadOnly NumericRows As New NumericUpDown()
    Private ReadOnly NumericColumns As New NumericUpDown()
    Private ReadOnly LabelCellCountValue As New Label()
    Private ReadOnly ComboOrientation As New ComboBox()
    Private ReadOnly ComboFillDirection As New ComboBox()
    Private ReadOnly ComboHorizontalOrder As New ComboBox()
    Private ReadOnly NumericWidthMm As New NumericUpDown()
    Private ReadOnly NumericHeightMm As New NumericUpDown()
    Private ReadOnly ComboBubbleGridMatch As New ComboBox()
    Private ReadOnly ButtonMatchBubbleRows As New Button()

    Private ReadOnly ComboAutoFillType As New ComboBox()
    Private ReadOnly NumericAutoStart As New NumericUpDown()
    Private ReadOnly NumericAutoEnd As New NumericUpDown()
    Private ReadOnly NumericAutoStep As New NumericUpDown()
    Private ReadOnly ButtonAutoFill As New Button()
    Private ReadOnly ButtonClearCells As New Button()
    Private ReadOnly DataGridCells As New DataGridView()

    Private ReadOnly NumericOuterLineWidth As New NumericUpDown()
    Private ReadOnly NumericInnerLineWidth As New NumericUpDown()
    Private ReadOnly ComboLineStyle As New ComboBox()
    Private ReadOnly ButtonLineColor As New Button()
    Private ReadOnly CheckFillEnabled As New CheckBox()
    Private ReadOnly ButtonFillColor As New Button()

    Private ReadOnly ComboFontFamily As New ComboBox()
    Private ReadOnly NumericFontSize As New NumericUpDown()
    Private ReadOnly CheckBold As New CheckBox()
    Private ReadOnly CheckItalic As New CheckBox()
    Private ReadOnly ButtonTextColor As New Button()
    Private ReadOnly ComboTextDirection As New ComboBox()
    Private ReadOnly CheckAutoFitText As New CheckBox()
    Private ReadOnly ComboHorizontalAlignment As New ComboBox()
    Private ReadOnly ComboVerticalAlignment As New ComboBox()
    Private ReadOnly NumericCellPadding As New NumericUpDown()

    Private ReadOnly ButtonDrawOnPage As New Button()
    Private ReadOnly ButtonCancel As New Button()

    ''' <summary>
    ''' In-memory preset library. It is loaded once in the constructor, changed by Save, Save As and
    ''' Delete, and written back whole by SavePresetLibrary. It is kept sorted by name so its order
    ''' matches ComboPreset.
    ''' </summary>
    Private ReadOnly _presets As New List(Of TablePresetRecord)()
    ''' <summary>
    ''' Filled from the constructor argument with null entries skipped; the combo holds the same
    ''' option objects.
    ''' </summary>
    Private ReadOnly _bubbleGridMatchOptions As New List(Of OMRTableBubbleGridRowMatchOption)()
    ''' <summary>
    ''' The three colors live in fields rather than in controls because they are picked through a
    ''' ColorDialog. RefreshColorButtons has to run after any change so the button previews match.
    ''' </summary>
    Private _lineColor As Color = Color.Black
    Private _textColor As Color = Color.Black
    Private _fillColor As Color = Color.White
    ''' <summary>
    ''' Assigned only when the primary button is clicked; it stays Nothing on cancel.
    ''' </summary>
    Private _requestedTableTemplate As OMRTableLayoutItem
    ''' <summary>
    ''' True when the constructor received a table. It only changes the window caption and the
    ''' primary button text in UpdateModeUserInterface; the template itself is built the same way in
    ''' both modes.
    ''' </summary>
    Private ReadOnly _isEditMode As Boolean
    Private ReadOnly _editingTableName As String = String.Empty
    ''' <summary>
    ''' While True, every change handler that checks it returns at once. Code that sets several
    ''' controls in a row raises it inside Try/Finally, so an exception can't leave the handlers
    ''' switched off.
    ''' </summary>
    Private _suppressControlEvents As Boolean
    ''' <summary>
    ''' Cell count of the grid as last built by RebuildCellGrid. MatrixSizeChanged compares it with
    ''' NumericAutoEnd to decide whether the auto-fill end should follow a size change.
    ''' </summary>
    Private _lastCellCount As Integer
    ''' <summary>
    ''' Id of the bubble grid that the current rows or columns were matched to. It is cleared by any
    ''' manual change to size, orientation, width, height or the selected grid, so it is non-empty
    ''' only while the geometry still equals what Match produced.
    ''' </summary>
    Private _requestedBubbleGridMatchId As String = String.Empty
    ''' <summary>
    ''' Set when reading or parsing the preset file failed. SavePresetLibrary then asks before
    ''' replacing the file, and it is cleared after a successful write.
    ''' </summary>
    Private _presetLoadFailed As Boolean

    ''' <summary>
    ''' Looks up a translation keyed "FormOMRTableDesigner." plus key, passing the trimmed English
    ''' text as the fallback. It then puts back one leading and one trailing space if the fallback
    ''' had them. That lets sentence fragments be concatenated: " orientation. Change the Table
    ''' orientation to " comes back with a space on each side, whatever the translation returns.
    ''' </summary>
    Private Shared Function Loc(key As String, englishFallback As String) As String
        Dim translated As String = OMRLanguageBridge.T("FormOMRTableDesigner." & key, englishFallback.Trim())
        If englishFallback.StartsWith(" ", StringComparison.Ordinal) Then
            translated = " " & translated
        End If
        If englishFallback.EndsWith(" ", StringComparison.Ordinal) Then
            translated &= " "
        End If
        Return translated
    End Function

    Public ReadOnly Property RequestedTableTemplate As OMRTableLayoutItem
        Get
            Return _requestedTableTemplate
        End Get
    End Property

    Public ReadOnly Property RequestedBubbleGridMatchId As String
        Get
            Return _requestedBubbleGridMatchId
        End Get
    End Property

    ''' <summary>
    ''' Creates the designer in draw mode with no bubble grids to match against.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Public Sub New(ByVal existingTable As OMRTableLayoutItem)
        Me.New(existingTable, Nothing)
    End Sub

    ''' <summary>
    ''' The construction order matters. Controls must exist before defaults are applied, and the
    ''' font list must be filled before ApplyDefaults picks Segoe UI. The grid is built explicitly
    ''' because ApplyDefaults sets rows and columns with events suppressed. An existing table is
    ''' loaded last so it overrides the defaults, and the mode caption and preset buttons are
    ''' updated at the very end.
    ''' </summary>
    Public Sub New(ByVal existingTable As OMRTableLayoutItem, ByVal bubbleGridOptions As IEnumerable(Of OMRTableBubbleGridRowMatchOption))
        ' Edit state is fixed here, before any control is built, because both fields are ReadOnly.
        _isEditMode = (existingTable IsNot Nothing)
        If existingTable IsNot Nothing Then
            _editingTableName = If(existingTable.Name, String.Empty)
        End If

        InitializeWindow()
        BuildUserInterface()
        LoadFontFamilies()
        ApplyDefaults()
        RebuildCellGrid()
        LoadPresetLibrary()
        LoadBubbleGridMatchOptions(bubbleGridOptions)

        If existingTable IsNot Nothing Then
            LoadTableIntoControls(existingTable)
        End If

        UpdateModeUserInterface()
        UpdatePresetButtons()
    End Sub

    ''' <summary>
    ''' The form is meant to be shown modally over a parent, hence CenterParent, no taskbar entry
    ''' and no minimize or maximize box.
    ''' </summary>
    Private Sub InitializeWindow()
        Text = Loc("TableDesigner", "Table Designer")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        MinimumSize = New Size(650, 500)
        ClientSize = New Size(760, 570)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
    End Sub

    ''' <summary>
    ''' Three-row shell: a fixed-height preset strip, a tab area taking the remaining space and a
    ''' fixed-height button strip.
    ''' </summary>
    Private Sub BuildUserInterface()
        Dim outerLayout As New TableLayoutPanel()
        outerLayout.Dock = DockStyle.Fill
        outerLayout.ColumnCount = 1
        outerLayout.RowCount = 3
        outerLayout.Padding = New Padding(8)
        outerLayout.BackColor = SystemColors.Control
        With outerLayout
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
            .Controls.Add(BuildPresetStrip(), 0, 0)
            .Controls.Add(BuildDesignerTabs(), 0, 1)
            .Controls.Add(BuildBottomStrip(), 0, 2)
        End With
        ' Enter runs the primary button's Click handler, which builds the template. Escape closes
        ' with Cancel through ButtonCancel's DialogResult.
        AcceptButton = ButtonDrawOnPage
        CancelButton = ButtonCancel
        Controls.Add(outerLayout)
    End Sub

    Private Function BuildPresetStrip() As Control
        Dim strip As New FlowLayoutPanel()
        strip.Dock = DockStyle.Fill
        strip.FlowDirection = FlowDirection.LeftToRight
        strip.WrapContents = False
        strip.Padding = New Padding(0, 2, 0, 2)
        strip.Margin = Padding.Empty

        Dim presetLabel As New Label()
        presetLabel.Text = Loc("Preset", "Preset")
        presetLabel.AutoSize = True
        presetLabel.Margin = New Padding(0, 6, 6, 0)

        ComboPreset.DropDownStyle = ComboBoxStyle.DropDownList
        ComboPreset.Width = 220
        ComboPreset.Margin = New Padding(0, 2, 6, 0)
        ' Selecting a preset loads it into every control. RefreshPresetCombo changes the selection
        ' with events suppressed, so refreshing the list never reloads a preset.
        AddHandler ComboPreset.SelectedIndexChanged, AddressOf ComboPreset_SelectedIndexChanged

        ConfigureSmallCommandButton(ButtonPresetNew, Loc("New", "New"), 58)
        ConfigureSmallCommandButton(ButtonPresetSave, Loc("Save", "Save"), 58)
        ConfigureSmallCommandButton(ButtonPresetSaveAs, Loc("SaveAs", "Save As"), 70)
        ConfigureSmallCommandButton(ButtonPresetDelete, Loc("Delete", "Delete"), 62)
        AddHandler ButtonPresetNew.Click, AddressOf ButtonPresetNew_Click
        AddHandler ButtonPresetSave.Click, AddressOf ButtonPresetSave_Click
        AddHandler ButtonPresetSaveAs.Click, AddressOf ButtonPresetSaveAs_Click
        AddHandler ButtonPresetDelete.Click, AddressOf ButtonPresetDelete_Click

        strip.Controls.Add(presetLabel)
        strip.Controls.Add(ComboPreset)
        strip.Controls.Add(ButtonPresetNew)
        strip.Controls.Add(ButtonPresetSave)
        strip.Controls.Add(ButtonPresetSaveAs)
        strip.Controls.Add(ButtonPresetDelete)

        Return strip
    End Function

    Private Function BuildDesignerTabs() As Control
        Dim designerTabs As New TabControl()
        designerTabs.Dock = DockStyle.Fill
        designerTabs.Margin = New Padding(0, 3, 0, 3)

        Dim tableTab As New TabPage(Loc("TableCells", "Table && Cells"))
        tableTab.Padding = New Padding(6)

        Dim stylingTab As New TabPage(Loc("LinesText", "Lines && Text"))
        stylingTab.Padding = New Padding(6)

        Dim tableLayout As New TableLayoutPanel()
        tableLayout.Dock = DockStyle.Fill
        tableLayout.ColumnCount = 2
        tableLayout.RowCount = 1
        tableLayout.Padding = Padding.Empty
        With tableLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 245.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            .Controls.Add(BuildLayoutGroup(), 0, 0)
        End With

        Dim rightPanel As New TableLayoutPanel()
        rightPanel.Dock = DockStyle.Fill
        rightPanel.ColumnCount = 1
        rightPanel.RowCount = 2
        rightPanel.Padding = New Padding(6, 0, 0, 0)
        With rightPanel
            ' The auto-fill group gets a fixed 104-pixel row and the cell grid takes the rest.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 104.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            .Controls.Add(BuildAutoFillGroup(), 0, 0)
            .Controls.Add(BuildCellTextGroup(), 0, 1)
        End With
        tableLayout.Controls.Add(rightPanel, 1, 0)

        tableTab.Controls.Add(tableLayout)

        Dim stylingLayout As New TableLayoutPanel()
        stylingLayout.Dock = DockStyle.Fill
        stylingLayout.ColumnCount = 2
        stylingLayout.RowCount = 1
        stylingLayout.Padding = Padding.Empty
        With stylingLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .Controls.Add(BuildLineGroup(), 0, 0)
            .Controls.Add(BuildTextGroup(), 1, 0)
        End With
        stylingTab.Controls.Add(stylingLayout)

        designerTabs.TabPages.Add(tableTab)
        designerTabs.TabPages.Add(stylingTab)

        Return designerTabs
    End Function

    Private Function BuildBottomStrip() As Control
        Dim strip As New FlowLayoutPanel()
        strip.Dock = DockStyle.Fill
        strip.FlowDirection = FlowDirection.RightToLeft
        strip.WrapContents = False
        strip.Padding = New Padding(0, 5, 0, 0)

        ButtonDrawOnPage.Text = Loc("DrawOnPage", "Draw on Page")
        ButtonDrawOnPage.AutoSize = True
        ButtonDrawOnPage.MinimumSize = New Size(112, 28)
        ' DialogResult stays None so the button does not set a result on its own. The Click
        ' handler sets OK only after it has captured the template.
        ButtonDrawOnPage.DialogResult = DialogResult.None
        AddHandler ButtonDrawOnPage.Click, AddressOf ButtonDrawOnPage_Click

        ButtonCancel.Text = Loc("Cancel", "Cancel")
        ButtonCancel.AutoSize = True
        ButtonCancel.MinimumSize = New Size(82, 28)
        ' Cancel closes the form without touching RequestedTableTemplate.
        ButtonCancel.DialogResult = DialogResult.Cancel

        strip.Controls.Add(ButtonDrawOnPage)
        strip.Controls.Add(ButtonCancel)
        Return strip
    End Function

    Private Function BuildLayoutGroup() As Control
        Dim group As New GroupBox()
        group.Text = Loc("Layout", "Layout")
        group.Dock = DockStyle.Fill
        group.Padding = New Padding(8)

        Dim settingsLayout As TableLayoutPanel = CreateSettingsTable(10)

        ' Rows and columns each range from 1 to 100, so the grid holds at most 10,000 cells, far
        ' below NumericAutoEnd's maximum of 1,000,000.
        ConfigureIntegerNumeric(NumericRows, 1D, 100D, 3D)
        ConfigureIntegerNumeric(NumericColumns, 1D, 100D, 3D)
        ' Both size controls share one handler. It rebuilds the grid and may move the auto-fill
        ' end value.
        AddHandler NumericRows.ValueChanged, AddressOf MatrixSizeChanged
        AddHandler NumericColumns.ValueChanged, AddressOf MatrixSizeChanged

        LabelCellCountValue.AutoSize = True
        LabelCellCountValue.TextAlign = ContentAlignment.MiddleLeft

        ComboOrientation.DropDownStyle = ComboBoxStyle.DropDownList
        ' Item order matters: index 0 is Vertical and index 1 is Horizontal, as read by
        ' ResolveTableOrientation and IsHorizontalTableOrientation.
        ComboOrientation.Items.Add(Loc("Vertical", "Vertical"))
        ComboOrientation.Items.Add(Loc("Horizontal", "Horizontal"))
        AddHandler ComboOrientation.SelectedIndexChanged, AddressOf TableOrientationChanged

        ' Index 0 (across rows) maps to AcrossThenDown and index 1 (down columns) maps to
        ' DownThenAcross in ResolveFillDirection.
        ComboFillDirection.DropDownStyle = ComboBoxStyle.DropDownList
        ComboFillDirection.Items.Add(Loc("AcrossRows", "Across rows"))
        ComboFillDirection.Items.Add(Loc("DownColumns", "Down columns"))

        ComboHorizontalOrder.DropDownStyle = ComboBoxStyle.DropDownList
        ComboHorizontalOrder.Items.Add(Loc("LeftToRight", "Left to Right"))
        ComboHorizontalOrder.Items.Add(Loc("RightToLeft", "Right to Left"))
        AddHandler ComboHorizontalOrder.SelectedIndexChanged, AddressOf HorizontalOrderChanged

        ' Width allows 10–210 mm and height allows 5–297 mm. Because the ranges differ, swapping
        ' width and height on an orientation change can be clamped.
        ConfigureDecimalNumeric(NumericWidthMm, 10D, 210D, 90D, 1, 1D)
        ConfigureDecimalNumeric(NumericHeightMm, 5D, 297D, 45D, 1, 1D)
        ' Editing width or height by hand only drops the bubble-grid match id; the grid itself is
        ' not rebuilt.
        AddHandler NumericWidthMm.ValueChanged, AddressOf MatchedGeometryControlChanged
        AddHandler NumericHeightMm.ValueChanged, AddressOf MatchedGeometryControlChanged

        ComboBubbleGridMatch.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBubbleGridMatch.Dock = DockStyle.Fill
        AddHandler ComboBubbleGridMatch.SelectedIndexChanged, AddressOf BubbleGridMatchSelectionChanged

        ButtonMatchBubbleRows.Text = Loc("MatchRows", "Match Rows")
        ButtonMatchBubbleRows.Dock = DockStyle.Fill
        ' Stays disabled until UpdateBubbleGridMatchUserInterface sees an option selected.
        ButtonMatchBubbleRows.Enabled = False
        AddHandler ButtonMatchBubbleRows.Click, AddressOf ButtonMatchBubbleRows_Click

        AddSettingsRow(settingsLayout, 0, Loc("Rows", "Rows"), NumericRows)
        AddSettingsRow(settingsLayout, 1, Loc("Columns", "Columns"), NumericColumns)
        AddSettingsRow(settingsLayout, 2, Loc("CellCount", "Cell count"), LabelCellCountValue)
        AddSettingsRow(settingsLayout, 3, Loc("Orientation", "Orientation"), ComboOrientation)
        AddSettingsRow(settingsLayout, 4, Loc("CellOrder", "Cell order"), ComboFillDirection)
        AddSettingsRow(settingsLayout, 5, Loc("HorizontalOrder", "Horizontal order"), ComboHorizontalOrder)
        AddSettingsRow(settingsLayout, 6, Loc("WidthMm", "Width (mm)"), NumericWidthMm)
        AddSettingsRow(settingsLayout, 7, Loc("HeightMm", "Height (mm)"), NumericHeightMm)
        AddSettingsRow(settingsLayout, 8, Loc("BubbleGrid", "Bubble Grid"), ComboBubbleGridMatch)
        AddSettingsRow(settingsLayout, 9, Loc("QuestionCenters", "Question centers"), ButtonMatchBubbleRows)

        group.Controls.Add(settingsLayout)
        Return group
    End Function

    Private Function BuildAutoFillGroup() As Control
        Dim group As New GroupBox()
        group.Text = Loc("AutoFill", "Auto Fill")
        group.Dock = DockStyle.Fill
        group.Padding = New Padding(7)

        Dim autoFillLayout As New TableLayoutPanel()
        autoFillLayout.Dock = DockStyle.Fill
        autoFillLayout.ColumnCount = 6
        autoFillLayout.RowCount = 2
        autoFillLayout.Padding = Padding.Empty
        With autoFillLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 13.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

            ComboAutoFillType.DropDownStyle = ComboBoxStyle.DropDownList
            ' BuildAutoFillValues and UpdateAutoFillNumericState rely on these index positions: 0
            ' numbers, 1 and 2 the fixed letter lists, 3 and 4 upper- and lower-case Latin
            ' letters, 5 Roman numerals, 6 custom list.
            ComboAutoFillType.Items.AddRange(New Object() {
                Loc("Numbers", "Numbers"),
                Loc("ArabicAlphabet", "Arabic Alphabet"),
                Loc("PersianAlphabet", "Persian Alphabet"),
                Loc("EnglishAZ", "English A-Z"),
                Loc("EnglishAZ2", "English a-z"),
                Loc("RomanNumerals", "Roman Numerals"),
                Loc("CustomList", "Custom List...")})
            ComboAutoFillType.Dock = DockStyle.Fill
            AddHandler ComboAutoFillType.SelectedIndexChanged, AddressOf ComboAutoFillType_SelectedIndexChanged

            ' Start and end span ±1,000,000 and the step is at most 100,000, which keeps
            ' BuildIntegerSequence's running value inside Integer range.
            ConfigureIntegerNumeric(NumericAutoStart, -1000000D, 1000000D, 1D)
            ConfigureIntegerNumeric(NumericAutoEnd, -1000000D, 1000000D, 9D)
            ConfigureIntegerNumeric(NumericAutoStep, 1D, 100000D, 1D)

            ButtonAutoFill.Text = Loc("Fill", "Fill")
            ButtonAutoFill.Dock = DockStyle.Fill
            AddHandler ButtonAutoFill.Click, AddressOf ButtonAutoFill_Click

            ButtonClearCells.Text = Loc("Clear", "Clear")
            ButtonClearCells.Dock = DockStyle.Fill
            AddHandler ButtonClearCells.Click, AddressOf ButtonClearCells_Click

            .Controls.Add(ComboAutoFillType, 0, 0)
            ' The type combo spans the first four columns; Fill and Clear sit in the last two.
            .SetColumnSpan(ComboAutoFillType, 4)
            .Controls.Add(ButtonAutoFill, 4, 0)
            .Controls.Add(ButtonClearCells, 5, 0)
            .Controls.Add(CreateInlineCaption(Loc("Start", "Start")), 0, 1)
            .Controls.Add(NumericAutoStart, 1, 1)
            .Controls.Add(CreateInlineCaption(Loc("End", "End")), 2, 1)
            .Controls.Add(NumericAutoEnd, 3, 1)
            .Controls.Add(CreateInlineCaption(Loc("Step", "Step")), 4, 1)
            .Controls.Add(NumericAutoStep, 5, 1)
        End With

        group.Controls.Add(autoFillLayout)
        Return group
    End Function

    Private Function BuildCellTextGroup() As Control
        Dim group As New GroupBox()
        group.Text = Loc("CellText", "Cell Text")
        group.Dock = DockStyle.Fill
        group.Padding = New Padding(6)

        ConfigureCellGrid()
        group.Controls.Add(DataGridCells)

        Return group
    End Function

    Private Function BuildLineGroup() As Control
        Dim group As New GroupBox()
        group.Text = Loc("LinesAndFill", "Lines and Fill")
        group.Dock = DockStyle.Fill
        group.Padding = New Padding(8)
        group.Margin = New Padding(0, 0, 4, 0)

        Dim settingsLayout As TableLayoutPanel = CreateSettingsTable(6)

        ' Line widths are in millimetres with 0.05 mm resolution.
        ConfigureDecimalNumeric(NumericOuterLineWidth, 0.05D, 5D, 0.35D, 2, 0.05D)
        ConfigureDecimalNumeric(NumericInnerLineWidth, 0.05D, 5D, 0.2D, 2, 0.05D)

        ComboLineStyle.DropDownStyle = ComboBoxStyle.DropDownList
        ComboLineStyle.Items.AddRange(New Object() {
            Loc("Solid", "Solid"),
            Loc("Dash", "Dash"),
            Loc("Dot", "Dot"),
            Loc("DashDot", "Dash Dot")})

        ConfigureColorButton(ButtonLineColor, AddressOf LineColor_Click)
        ConfigureColorButton(ButtonFillColor, AddressOf FillColor_Click)
        CheckFillEnabled.Text = Loc("FillCells", "Fill cells")
        CheckFillEnabled.AutoSize = True
        ' The fill color button is usable only while cell fill is on. This handler does not check
        ' _suppressControlEvents, so it also runs during ApplyDefaults and LoadTableIntoControls.
        ' Those methods still set Enabled directly, because no event fires when Checked already
        ' has the target value.
        AddHandler CheckFillEnabled.CheckedChanged, Sub(sender As Object, e As EventArgs)
                                                        ButtonFillColor.Enabled = CheckFillEnabled.Checked
                                                    End Sub

        AddSettingsRow(settingsLayout, 0, Loc("OuterWidthMm", "Outer width (mm)"), NumericOuterLineWidth)
        AddSettingsRow(settingsLayout, 1, Loc("InnerWidthMm", "Inner width (mm)"), NumericInnerLineWidth)
        AddSettingsRow(settingsLayout, 2, Loc("LineStyle", "Line style"), ComboLineStyle)
        AddSettingsRow(settingsLayout, 3, Loc("LineColor", "Line color"), ButtonLineColor)
        AddSettingsRow(settingsLayout, 4, Loc("CellFill", "Cell fill"), CheckFillEnabled)
        AddSettingsRow(settingsLayout, 5, Loc("FillColor", "Fill color"), ButtonFillColor)

        group.Controls.Add(settingsLayout)
        Return group
    End Function

    Private Function BuildTextGroup() As Control
        Dim group As New GroupBox()
        group.Text = Loc("Text", "Text")
        group.Dock = DockStyle.Fill
        group.Padding = New Padding(8)
        group.Margin = New Padding(4, 0, 0, 0)

        Dim settingsLayout As TableLayoutPanel = CreateSettingsTable(10)

        ComboFontFamily.DropDownStyle = ComboBoxStyle.DropDownList
        ' The combo is sorted, so a name added later by EnsureFontFamilyAvailable lands in
        ' alphabetical position. Code therefore finds entries with FindStringExact rather than by
        ' insertion index.
        ComboFontFamily.Sorted = True
        ConfigureDecimalNumeric(NumericFontSize, 4D, 72D, 10D, 1, 0.5D)
        CheckBold.Text = Loc("Bold", "Bold")
        CheckBold.AutoSize = True
        CheckItalic.Text = Loc("Italic", "Italic")
        CheckItalic.AutoSize = True
        ConfigureColorButton(ButtonTextColor, AddressOf TextColor_Click)

        ComboTextDirection.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 is Automatic, 1 left to right and 2 right to left, mirrored by
        ' ResolveTextDirection and GetTextDirectionIndex.
        ComboTextDirection.Items.AddRange(New Object() {
            Loc("Automatic", "Automatic"),
            Loc("LeftToRight", "Left to Right"),
            Loc("RightToLeft", "Right to Left")})
        CheckAutoFitText.Text = Loc("ShrinkToFit", "Shrink to fit")
        CheckAutoFitText.AutoSize = True
        ComboHorizontalAlignment.DropDownStyle = ComboBoxStyle.DropDownList
        ComboHorizontalAlignment.Items.AddRange(New Object() {
            Loc("Left", "Left"),
            Loc("Center", "Center"),
            Loc("Right", "Right")})
        ComboVerticalAlignment.DropDownStyle = ComboBoxStyle.DropDownList
        ComboVerticalAlignment.Items.AddRange(New Object() {
            Loc("Top", "Top"),
            Loc("Middle", "Middle"),
            Loc("Bottom", "Bottom")})
        ConfigureDecimalNumeric(NumericCellPadding, 0D, 10D, 1D, 1, 0.25D)

        AddSettingsRow(settingsLayout, 0, Loc("Font", "Font"), ComboFontFamily)
        AddSettingsRow(settingsLayout, 1, Loc("SizePt", "Size (pt)"), NumericFontSize)
        AddSettingsRow(settingsLayout, 2, Loc("Bold", "Bold"), CheckBold)
        AddSettingsRow(settingsLayout, 3, Loc("Italic", "Italic"), CheckItalic)
        AddSettingsRow(settingsLayout, 4, Loc("TextColor", "Text color"), ButtonTextColor)
        AddSettingsRow(settingsLayout, 5, Loc("Direction", "Direction"), ComboTextDirection)
        AddSettingsRow(settingsLayout, 6, Loc("AutoFit", "Auto fit"), CheckAutoFitText)
        AddSettingsRow(settingsLayout, 7, Loc("Horizontal", "Horizontal"), ComboHorizontalAlignment)
        AddSettingsRow(settingsLayout, 8, Loc("Vertical", "Vertical"), ComboVerticalAlignment)
        AddSettingsRow(settingsLayout, 9, Loc("PaddingMm", "Padding (mm)"), NumericCellPadding)

        group.Controls.Add(settingsLayout)
        Return group
    End Function

    ''' <summary>
    ''' Builds a two-column caption/editor table whose rows share the height equally. With 10 rows
    ''' each row gets 10%; with 6 rows each gets about 16.7%.
    ''' </summary>
    Private Shared Function CreateSettingsTable(rowCountValue As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 2
        table.RowCount = rowCountValue
        table.Padding = New Padding(0)
        table.Margin = Padding.Empty

        With table
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
            For rowIndex As Integer = 0 To rowCountValue - 1
                .RowStyles.Add(New RowStyle(SizeType.Percent, CSng(100.0R / rowCountValue)))
            Next
        End With

        Return table
    End Function

    ''' <summary>
    ''' Puts a left-aligned caption in column 0 and the editor in column 1 of the given row. The
    ''' editor is docked to fill its cell, which overrides any Dock set on it earlier.
    ''' </summary>
    Private Shared Sub AddSettingsRow(table As TableLayoutPanel, rowIndex As Integer, caption As String, editor As Control)
        Dim captionLabel As New Label()
        captionLabel.Text = caption
        captionLabel.Dock = DockStyle.Fill
        captionLabel.TextAlign = ContentAlignment.MiddleLeft
        captionLabel.AutoEllipsis = True
        captionLabel.Margin = New Padding(0, 1, 6, 1)

        editor.Dock = DockStyle.Fill
        editor.Margin = New Padding(0, 1, 0, 1)

        table.Controls.Add(captionLabel, 0, rowIndex)
        table.Controls.Add(editor, 1, rowIndex)
    End Sub

    Private Shared Function CreateInlineCaption(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True,
            .Margin = New Padding(2, 4, 2, 0)}
    End Function

    Private Shared Sub ConfigureSmallCommandButton(targetButton As Button, textValue As String, widthValue As Integer)
        targetButton.Text = textValue
        targetButton.Width = widthValue
        targetButton.Height = 26
        targetButton.Margin = New Padding(0, 2, 5, 0)
    End Sub

    ''' <summary>
    ''' Minimum and Maximum are set before Value because assigning a Value outside the current range
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Sub ConfigureIntegerNumeric(numericControl As NumericUpDown, minimumValue As Decimal, maximumValue As Decimal, defaultValue As Decimal)
        numericControl.Minimum = minimumValue
        numericControl.Maximum = maximumValue
        numericControl.DecimalPlaces = 0
        numericControl.Increment = 1D
        numericControl.Value = defaultValue
        numericControl.TextAlign = HorizontalAlignment.Right
        numericControl.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Uses the same order as the integer variant. There is no Dock here because each of these
    ''' editors is placed through AddSettingsRow, which docks it.
    ''' </summary>
    Private Shared Sub ConfigureDecimalNumeric(numericControl As NumericUpDown, minimumValue As Decimal, maximumValue As Decimal, defaultValue As Decimal,
                                               decimalPlacesValue As Integer, incrementValue As Decimal)
        numericControl.Minimum = minimumValue
        numericControl.Maximum = maximumValue
        numericControl.DecimalPlaces = decimalPlacesValue
        numericControl.Increment = incrementValue
        numericControl.Value = defaultValue
        numericControl.TextAlign = HorizontalAlignment.Right
    End Sub

    ''' <summary>
    ''' ApplyColorButtonPreview overwrites the text later. UseVisualStyleBackColor is off so that
    ''' the BackColor preview actually shows.
    ''' </summary>
    Private Shared Sub ConfigureColorButton(targetButton As Button, clickHandler As EventHandler)
        targetButton.Text = Loc("Choose", "Choose...")
        targetButton.FlatStyle = FlatStyle.Standard
        targetButton.UseVisualStyleBackColor = False
        AddHandler targetButton.Click, clickHandler
    End Sub

    ''' <summary>
    ''' Users cannot add, delete or reorder rows and columns; the grid shape comes only from the
    ''' Rows and Columns numerics through RebuildCellGrid. Multi-cell selection and wrapped text are
    ''' allowed, and editing starts on a keystroke or F2.
    ''' </summary>
    Private Sub ConfigureCellGrid()
        DataGridCells.Dock = DockStyle.Fill
        DataGridCells.AllowUserToAddRows = False
        DataGridCells.AllowUserToDeleteRows = False
        DataGridCells.AllowUserToOrderColumns = False
        DataGridCells.AllowUserToResizeRows = True
        DataGridCells.AllowUserToResizeColumns = True
        DataGridCells.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        DataGridCells.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridCells.MultiSelect = True
        DataGridCells.RowHeadersWidth = 52
        DataGridCells.BackgroundColor = SystemColors.Window
        DataGridCells.BorderStyle = BorderStyle.FixedSingle
        DataGridCells.EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        DataGridCells.DefaultCellStyle.WrapMode = DataGridViewTriState.True
    End Sub

    ''' <summary>
    ''' Fills the font combo with installed family names. If enumeration throws ArgumentException or
    ''' yields nothing, three common names are added, so the combo is never empty and ApplyDefaults
    ''' can fall back to index 0.
    ''' </summary>
    Private Sub LoadFontFamilies()
        Try
            Using installedFonts As New Drawing.Text.InstalledFontCollection()
                For Each fontFamilyDefinition As FontFamily In installedFonts.Families
                    ComboFontFamily.Items.Add(fontFamilyDefinition.Name)
                Next
            End Using
        Catch ex As ArgumentException
        End Try

        If ComboFontFamily.Items.Count = 0 Then
            ComboFontFamily.Items.Add("Segoe UI")
            ComboFontFamily.Items.Add("Arial")
            ComboFontFamily.Items.Add("Times New Roman")
        End If
    End Sub

    ''' <summary>
    ''' Resets every control to the built-in defaults with handlers suppressed, so no intermediate
    ''' grid rebuild, orientation swap or match-id clearing happens. The cell grid is not rebuilt
    ''' here; callers do that afterwards. Color buttons, auto-fill enablement and the match button
    ''' are refreshed once suppression ends.
    ''' </summary>
    Private Sub ApplyDefaults()
        _requestedBubbleGridMatchId = String.Empty
        _suppressControlEvents = True
        Try
            NumericRows.Value = 3D
            NumericColumns.Value = 3D
            ComboOrientation.SelectedIndex = 0
            ComboFillDirection.SelectedIndex = 0
            ComboHorizontalOrder.SelectedIndex = 0
            ' Defaults here are 45 mm wide and 90 mm tall, replacing the initial values given in
            ' BuildLayoutGroup.
            NumericWidthMm.Value = 45D
            NumericHeightMm.Value = 90D
            NumericOuterLineWidth.Value = 0.35D
            NumericInnerLineWidth.Value = 0.2D
            ComboLineStyle.SelectedIndex = 0
            ' Index 1 is Center for the horizontal combo and Middle for the vertical one.
            ComboHorizontalAlignment.SelectedIndex = 1
            ComboVerticalAlignment.SelectedIndex = 1

            ' Prefers Segoe UI and otherwise takes the first name in the sorted list.
            Dim defaultFontIndex As Integer = ComboFontFamily.FindStringExact("Segoe UI")
            ComboFontFamily.SelectedIndex = If(defaultFontIndex >= 0, defaultFontIndex, 0)

            NumericFontSize.Value = 10D
            ComboTextDirection.SelectedIndex = 0
            CheckAutoFitText.Checked = True
            NumericCellPadding.Value = 1D
            CheckBold.Checked = False
            CheckItalic.Checked = False
            CheckFillEnabled.Checked = False
            ' Set directly because CheckedChanged does not fire when the box is already unchecked.
            ButtonFillColor.Enabled = False
            _lineColor = Color.Black
            _textColor = Color.Black
            _fillColor = Color.White
            ComboAutoFillType.SelectedIndex = 0
            NumericAutoStart.Value = 1D
            NumericAutoEnd.Value = 9D
            NumericAutoStep.Value = 1D
        Finally
            _suppressControlEvents = False
        End Try
        RefreshColorButtons()
        UpdateAutoFillNumericState()
        UpdateBubbleGridMatchUserInterface()
    End Sub

    ''' <summary>
    ''' In edit mode the caption shows the table name, or a generic edit caption if the name is
    ''' blank. The primary button then reads Apply Changes and gets a slightly wider minimum size
    ''' for the longer text.
    ''' </summary>
    Private Sub UpdateModeUserInterface()
        If _isEditMode Then
            Text = If(String.IsNullOrWhiteSpace(_editingTableName),
                      Loc("TableDesignerEditTable", "Table Designer - Edit Table"),
                      Loc("TableDesigner2", "Table Designer - ") & _editingTableName)
            ButtonDrawOnPage.Text = Loc("ApplyChanges", "Apply Changes")
            ButtonDrawOnPage.MinimumSize = New Size(118, 28)
        Else
            Text = Loc("TableDesigner", "Table Designer")
            ButtonDrawOnPage.Text = Loc("DrawOnPage", "Draw on Page")
            ButtonDrawOnPage.MinimumSize = New Size(112, 28)
        End If
    End Sub

    ''' <summary>
    ''' Runs when Rows or Columns is changed by hand, and drops any bubble-grid match. The grid is
    ''' rebuilt keeping texts at their row/column positions. The auto-fill end follows the cell
    ''' count only if it still equalled the old count, so a custom end value is left alone. Example:
    ''' a 3×3 grid with end 9 set to 4 rows moves end to 12; with end 5, it stays 5.
    ''' </summary>
    Private Sub MatrixSizeChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        If ReferenceEquals(sender, NumericRows) OrElse ReferenceEquals(sender, NumericColumns) Then
            _requestedBubbleGridMatchId = String.Empty
        End If

        ' Must be read before RebuildCellGrid, which overwrites _lastCellCount.
        Dim previousCellCount As Integer = _lastCellCount
        RebuildCellGrid()
        Dim newCellCount As Integer = Convert.ToInt32(NumericRows.Value) * Convert.ToInt32(NumericColumns.Value)
        If previousCellCount > 0 AndAlso NumericAutoEnd.Value = previousCellCount AndAlso newCellCount <= Convert.ToInt32(NumericAutoEnd.Maximum) Then
            NumericAutoEnd.Value = newCellCount
        End If
    End Sub

    ''' <summary>
    ''' Replaces the options list and the combo together; the combo shows each option through its
    ''' own ToString. When any options exist, the first one is selected, which also enables the
    ''' match button.
    ''' </summary>
    Private Sub LoadBubbleGridMatchOptions(options As IEnumerable(Of OMRTableBubbleGridRowMatchOption))
        _bubbleGridMatchOptions.Clear()
        ComboBubbleGridMatch.Items.Clear()

        If options IsNot Nothing Then
            For Each [option] As OMRTableBubbleGridRowMatchOption In options
                If [option] IsNot Nothing Then
                    _bubbleGridMatchOptions.Add([option])
                    ComboBubbleGridMatch.Items.Add([option])
                End If
            Next
        End If

        If ComboBubbleGridMatch.Items.Count > 0 Then
            ComboBubbleGridMatch.SelectedIndex = 0
        Else
            ComboBubbleGridMatch.SelectedIndex = -1
        End If

        UpdateBubbleGridMatchUserInterface()
    End Sub

    ''' <summary>
    ''' Choosing another bubble grid invalidates any previous match, since the current geometry no
    ''' longer belongs to the selected grid.
    ''' </summary>
    Private Sub BubbleGridMatchSelectionChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        _requestedBubbleGridMatchId = String.Empty
        UpdateBubbleGridMatchUserInterface()
    End Sub

    Private Function IsHorizontalTableOrientation() As Boolean
        Return ComboOrientation.SelectedIndex = 1
    End Function

    ''' <summary>
    ''' The caption says Columns for a horizontal table and Rows for a vertical one, because
    ''' matching sets the column count or the row count respectively.
    ''' </summary>
    Private Sub UpdateBubbleGridMatchUserInterface()
        ButtonMatchBubbleRows.Text = If(IsHorizontalTableOrientation(),
                                        Loc("MatchColumns", "Match Columns"),
                                        Loc("MatchRows", "Match Rows"))
        Dim selectedOption As OMRTableBubbleGridRowMatchOption = TryCast(ComboBubbleGridMatch.SelectedItem, OMRTableBubbleGridRowMatchOption)
        ButtonMatchBubbleRows.Enabled = selectedOption IsNot Nothing
    End Sub

    ''' <summary>
    ''' Copies the selected bubble grid's question count and suggested size into the table. A
    ''' horizontal table needs a horizontal bubble grid and takes its column count, width and
    ''' left/right order. A vertical table needs a vertical grid and takes its row count and height.
    ''' An orientation mismatch, or an option that reports it cannot match exactly, stops with an
    ''' information message and changes nothing.
    ''' </summary>
    Private Sub ButtonMatchBubbleRows_Click(sender As Object, e As EventArgs)
        Dim [option] As OMRTableBubbleGridRowMatchOption = TryCast(ComboBubbleGridMatch.SelectedItem, OMRTableBubbleGridRowMatchOption)
        If [option] Is Nothing Then
            Return
        End If

        Dim tableOrientation As OMRTableOrientation = ResolveTableOrientation()
        Dim requiredBubbleOrientation As OMRBubbleAnswerOrientation = If(tableOrientation = OMRTableOrientation.Horizontal, OMRBubbleAnswerOrientation.Horizontal, OMRBubbleAnswerOrientation.Vertical)
        If [option].BubbleOrientation <> requiredBubbleOrientation Then
            MessageBox.Show(Me,
                            Loc("TheSelectedBubbleGridUses", "The selected Bubble Grid uses ") & [option].BubbleOrientation.ToString() & Loc("OrientationChangeTheTableOrientationTo", " orientation. Change the Table orientation to ") & [option].BubbleOrientation.ToString() & Loc("BeforeMatching", " before matching."),
                            If(tableOrientation = OMRTableOrientation.Horizontal, Loc("MatchBubbleGridColumns", "Match Bubble Grid Columns"), Loc("MatchBubbleGridRows", "Match Bubble Grid Rows")),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Return
        End If

        If Not [option].CanMatchExactly Then
            MessageBox.Show(Me,
                            [option].StatusMessage,
                            If(tableOrientation = OMRTableOrientation.Horizontal, Loc("MatchBubbleGridColumns", "Match Bubble Grid Columns"), Loc("MatchBubbleGridRows", "Match Bubble Grid Rows")),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Return
        End If

        ' Commits an open cell edit so the captured texts include it.
        DataGridCells.EndEdit()
        ' Texts are captured in fill order before the shape changes and reapplied afterwards. The
        ' sequence of values therefore survives when rows or columns grow or shrink; values past
        ' the new cell count are dropped.
        Dim sequentialTexts As List(Of String) = CaptureSequentialCellTexts()

        ' Suppressed so MatrixSizeChanged and MatchedGeometryControlChanged neither rebuild the
        ' grid nor clear the id that is about to be set.
        _suppressControlEvents = True
        Try
            If tableOrientation = OMRTableOrientation.Horizontal Then
                ' Question counts outside 1–100 and sizes outside the numeric ranges are clamped,
                ' so the table can end up with fewer columns than the grid has questions.
                NumericColumns.Value = ClampDecimal(CDec([option].QuestionCount), NumericColumns.Minimum, NumericColumns.Maximum)
                NumericWidthMm.Value = ClampDecimal(CDec([option].SuggestedTableWidthMm), NumericWidthMm.Minimum, NumericWidthMm.Maximum)
                ComboHorizontalOrder.SelectedIndex = If([option].BubbleHorizontalDirection = OMRBubbleHorizontalDirection.RightToLeft, 1, 0)
            Else
                NumericRows.Value = ClampDecimal(CDec([option].QuestionCount), NumericRows.Minimum, NumericRows.Maximum)
                NumericHeightMm.Value = ClampDecimal(CDec([option].SuggestedTableHeightMm), NumericHeightMm.Minimum, NumericHeightMm.Maximum)
            End If
        Finally
            _suppressControlEvents = False
        End Try

        RebuildCellGrid()
        ApplySequentialCellTexts(sequentialTexts, ResolveFillDirection())
        ' Assigned only after all control changes are done, because the change handlers would
        ' clear it.
        _requestedBubbleGridMatchId = [option].ObjectId

        ' After a match, the auto-fill end always takes the new cell count, unlike
        ' MatrixSizeChanged, which only moves an end value the user had not changed.
        Dim cellCount As Integer = Convert.ToInt32(NumericRows.Value) * Convert.ToInt32(NumericColumns.Value)
        If cellCount <= Convert.ToInt32(NumericAutoEnd.Maximum) Then
            NumericAutoEnd.Value = cellCount
        End If
    End Sub

    Private Sub MatchedGeometryControlChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        _requestedBubbleGridMatchId = String.Empty
    End Sub

    ''' <summary>
    ''' Only mirrors the grid editor; cell values are not reordered.
    ''' </summary>
    Private Sub HorizontalOrderChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        ApplyHorizontalOrderToCellEditor()
    End Sub

    ''' <summary>
    ''' With right-to-left order the grid editor is mirrored, so column C1 appears on the right,
    ''' matching how the table orders its columns.
    ''' </summary>
    Private Sub ApplyHorizontalOrderToCellEditor()
        DataGridCells.RightToLeft = If(ResolveHorizontalOrder() = OMRTableHorizontalOrder.RightToLeft, RightToLeft.Yes, RightToLeft.No)
    End Sub

    ''' <summary>
    ''' Switching orientation transposes the layout: rows and columns swap, width and height swap,
    ''' and the cell texts are reapplied in their previous fill order. Example: 2 rows × 3 columns
    ''' at 90 × 45 mm with texts A–F across rows becomes 3 rows × 2 columns at 45 × 90 mm, filled A
    ''' B / C D / E F. Width and height use different ranges, so a height above 210 mm becomes a 210
    ''' mm width and a height below 10 mm becomes a 10 mm width.
    ''' </summary>
    Private Sub TableOrientationChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        DataGridCells.EndEdit()
        Dim sequentialTexts As List(Of String) = CaptureSequentialCellTexts()
        ' All old values are read before any is set, since each assignment below would otherwise
        ' read an already swapped value.
        Dim currentRows As Decimal = NumericRows.Value
        Dim currentColumns As Decimal = NumericColumns.Value
        Dim currentWidthMm As Decimal = NumericWidthMm.Value
        Dim currentHeightMm As Decimal = NumericHeightMm.Value

        _requestedBubbleGridMatchId = String.Empty
        _suppressControlEvents = True
        Try
            NumericRows.Value = ClampDecimal(currentColumns, NumericRows.Minimum, NumericRows.Maximum)
            NumericColumns.Value = ClampDecimal(currentRows, NumericColumns.Minimum, NumericColumns.Maximum)
            NumericWidthMm.Value = ClampDecimal(currentHeightMm, NumericWidthMm.Minimum, NumericWidthMm.Maximum)
            NumericHeightMm.Value = ClampDecimal(currentWidthMm, NumericHeightMm.Minimum, NumericHeightMm.Maximum)
        Finally
            _suppressControlEvents = False
        End Try

        RebuildCellGrid()
        ApplySequentialCellTexts(sequentialTexts, ResolveFillDirection())

        Dim cellCount As Integer = Convert.ToInt32(NumericRows.Value) * Convert.ToInt32(NumericColumns.Value)
        If cellCount <= Convert.ToInt32(NumericAutoEnd.Maximum) Then
            NumericAutoEnd.Value = cellCount
        End If

        UpdateBubbleGridMatchUserInterface()
    End Sub

    ''' <summary>
    ''' Recreates columns and rows for the current Rows and Columns values, carrying text over by a
    ''' "row:column" key so a cell keeps its text while its position still exists. Example: going
    ''' from 3×3 to 2×4 drops the third row's texts and leaves the new fourth column empty. It then
    ''' records the cell count, updates the count label and reapplies the right-to-left setting.
    ''' </summary>
    Private Sub RebuildCellGrid()
        Dim rowCountValue As Integer = Convert.ToInt32(NumericRows.Value)
        Dim columnCountValue As Integer = Convert.ToInt32(NumericColumns.Value)
        ' Keys are built with the invariant culture and compared ordinally, so the same position
        ' always yields the same key.
        Dim existingTexts As New Dictionary(Of String, String)(StringComparer.Ordinal)

        For rowIndex As Integer = 0 To DataGridCells.Rows.Count - 1
            For columnIndex As Integer = 0 To DataGridCells.Columns.Count - 1
                Dim key As String = rowIndex.ToString(CultureInfo.InvariantCulture) & ":" & columnIndex.ToString(CultureInfo.InvariantCulture)
                Dim cellValue As Object = DataGridCells.Rows(rowIndex).Cells(columnIndex).Value
                existingTexts(key) = If(cellValue Is Nothing, String.Empty, Convert.ToString(cellValue, CultureInfo.CurrentCulture))
            Next
        Next

        DataGridCells.Columns.Clear()
        DataGridCells.Rows.Clear()

        For columnIndex As Integer = 0 To columnCountValue - 1
            Dim column As New DataGridViewTextBoxColumn()
            column.Name = "Column_" & (columnIndex + 1).ToString(CultureInfo.InvariantCulture)
            column.HeaderText = "C" & (columnIndex + 1).ToString(CultureInfo.InvariantCulture)
            column.SortMode = DataGridViewColumnSortMode.NotSortable
            DataGridCells.Columns.Add(column)
        Next

        ' Adds all rows in one call; the header cells are then labelled R1, R2 and so on.
        DataGridCells.Rows.Add(rowCountValue)

        For rowIndex As Integer = 0 To rowCountValue - 1
            DataGridCells.Rows(rowIndex).HeaderCell.Value = "R" & (rowIndex + 1).ToString(CultureInfo.InvariantCulture)
            For columnIndex As Integer = 0 To columnCountValue - 1
                Dim key As String = rowIndex.ToString(CultureInfo.InvariantCulture) & ":" & columnIndex.ToString(CultureInfo.InvariantCulture)
                Dim previousText As String = String.Empty
                If existingTexts.TryGetValue(key, previousText) Then
                    DataGridCells.Rows(rowIndex).Cells(columnIndex).Value = previousText
                End If
            Next
        Next

        _lastCellCount = rowCountValue * columnCountValue
        LabelCellCountValue.Text = _lastCellCount.ToString(CultureInfo.InvariantCulture)
        ApplyHorizontalOrderToCellEditor()
    End Sub

    Private Sub LineColor_Click(sender As Object, e As EventArgs)
        _lineColor = ChooseColor(_lineColor)
        RefreshColorButtons()
    End Sub

    Private Sub TextColor_Click(sender As Object, e As EventArgs)
        _textColor = ChooseColor(_textColor)
        RefreshColorButtons()
    End Sub

    Private Sub FillColor_Click(sender As Object, e As EventArgs)
        _fillColor = ChooseColor(_fillColor)
        RefreshColorButtons()
    End Sub

    ''' <summary>
    ''' Returns the picked color on OK and the current color otherwise, so cancelling leaves the
    ''' field unchanged.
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

    Private Sub RefreshColorButtons()
        ApplyColorButtonPreview(ButtonLineColor, _lineColor)
        ApplyColorButtonPreview(ButtonTextColor, _textColor)
        ApplyColorButtonPreview(ButtonFillColor, _fillColor)
    End Sub

    ''' <summary>
    ''' A brightness below 0.5 switches the caption to white for contrast. Black (brightness 0) gets
    ''' white text and white (brightness 1) gets black text.
    ''' </summary>
    Private Shared Sub ApplyColorButtonPreview(targetButton As Button, colorValue As Color)
        targetButton.BackColor = colorValue
        targetButton.ForeColor = If(colorValue.GetBrightness() < 0.5F, Color.White, Color.Black)
        targetButton.Text = Loc("Choose", "Choose...")
    End Sub

    ''' <summary>
    ''' Commits any open cell edit, snapshots the controls into the template, then closes with OK.
    ''' </summary>
    Private Sub ButtonDrawOnPage_Click(sender As Object, e As EventArgs)
        DataGridCells.EndEdit()
        _requestedTableTemplate = CreateTableTemplateFromControls()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Builds a fresh template from the controls. Position is always 0,0 and the name is always
    ''' "Table", and each call gets a new Id. Opacity, visibility, lock state and z-index get fixed
    ''' values. Cell texts come in the current fill order, and the font falls back to Segoe UI when
    ''' nothing is selected.
    ''' </summary>
    Private Function CreateTableTemplateFromControls() As OMRTableLayoutItem
        Return New OMRTableLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = "Table",
            .LeftMm = 0R,
            .TopMm = 0R,
            .WidthMm = CDbl(NumericWidthMm.Value),
            .HeightMm = CDbl(NumericHeightMm.Value),
            .RowCount = Convert.ToInt32(NumericRows.Value),
            .ColumnCount = Convert.ToInt32(NumericColumns.Value),
            .Orientation = ResolveTableOrientation(),
            .FillDirection = ResolveFillDirection(),
            .HorizontalOrder = ResolveHorizontalOrder(),
            .OuterLineWidthMm = CDbl(NumericOuterLineWidth.Value),
            .InnerLineWidthMm = CDbl(NumericInnerLineWidth.Value),
            .LineStyle = ResolveLineStyle(),
            .LineColorArgb = _lineColor.ToArgb(),
            .FillEnabled = CheckFillEnabled.Checked,
            .FillColorArgb = _fillColor.ToArgb(),
            .FontFamily = If(ComboFontFamily.SelectedItem Is Nothing, "Segoe UI", ComboFontFamily.SelectedItem.ToString()),
            .FontSizePt = CDbl(NumericFontSize.Value),
            .IsBold = CheckBold.Checked,
            .IsItalic = CheckItalic.Checked,
            .TextColorArgb = _textColor.ToArgb(),
            .TextDirection = ResolveTextDirection(),
            .AutoFitText = CheckAutoFitText.Checked,
            .HorizontalAlignment = ResolveHorizontalAlignment(),
            .VerticalAlignment = ResolveVerticalAlignment(),
            .CellPaddingMm = CDbl(NumericCellPadding.Value),
            .Opacity = 100,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = 0,
            .CellTexts = CaptureSequentialCellTexts()
        }
    End Function

    ''' <summary>
    ''' Flattens the grid into a list in fill order, taking its bounds from the Rows and Columns
    ''' numerics. Down columns on a 2×3 grid reads (0,0), (1,0), (0,1), (1,1), (0,2), (1,2); across
    ''' rows reads each row left to right. Positions missing from the grid come back as empty
    ''' strings through GetCellEditorText.
    ''' </summary>
    Private Function CaptureSequentialCellTexts() As List(Of String)
        Dim results As New List(Of String)()
        Dim rowCountValue As Integer = Convert.ToInt32(NumericRows.Value)
        Dim columnCountValue As Integer = Convert.ToInt32(NumericColumns.Value)

        If ComboFillDirection.SelectedIndex = 1 Then
            For columnIndex As Integer = 0 To columnCountValue - 1
                For rowIndex As Integer = 0 To rowCountValue - 1
                    results.Add(GetCellEditorText(rowIndex, columnIndex))
                Next
            Next
        Else
            For rowIndex As Integer = 0 To rowCountValue - 1
                For columnIndex As Integer = 0 To columnCountValue - 1
                    results.Add(GetCellEditorText(rowIndex, columnIndex))
                Next
            Next
        End If

        Return results
    End Function

    ''' <summary>
    ''' Out-of-range positions and empty cells both give an empty string, so
    ''' CaptureSequentialCellTexts always returns exactly rows × columns entries.
    ''' </summary>
    Private Function GetCellEditorText(rowIndex As Integer, columnIndex As Integer) As String
        If rowIndex < 0 OrElse rowIndex >= DataGridCells.Rows.Count OrElse columnIndex < 0 OrElse columnIndex >= DataGridCells.Columns.Count Then
            Return String.Empty
        End If

        Dim cellValue As Object = DataGridCells.Rows(rowIndex).Cells(columnIndex).Value
        Return If(cellValue Is Nothing, String.Empty, Convert.ToString(cellValue, CultureInfo.CurrentCulture))
    End Function

    ''' <summary>
    ''' Writes a template into every control with handlers suppressed, then rebuilds the grid,
    ''' refills it and refreshes the dependent UI. Row and column counts are raised to at least 1
    ''' and clamped to 1–100; other numbers are clamped to their control ranges. Any earlier
    ''' bubble-grid match is dropped.
    ''' </summary>
    Private Sub LoadTableIntoControls(source As OMRTableLayoutItem)
        If source Is Nothing Then
            Return
        End If

        _requestedBubbleGridMatchId = String.Empty
        _suppressControlEvents = True
        Try
            NumericRows.Value = ClampDecimal(CDec(Math.Max(1, source.RowCount)), NumericRows.Minimum, NumericRows.Maximum)
            NumericColumns.Value = ClampDecimal(CDec(Math.Max(1, source.ColumnCount)), NumericColumns.Minimum, NumericColumns.Maximum)
            NumericWidthMm.Value = ClampDecimal(CDec(source.WidthMm), NumericWidthMm.Minimum, NumericWidthMm.Maximum)
            NumericHeightMm.Value = ClampDecimal(CDec(source.HeightMm), NumericHeightMm.Minimum, NumericHeightMm.Maximum)
            ComboOrientation.SelectedIndex = GetTableOrientationIndex(source.Orientation)
            ' Any fill direction other than DownThenAcross maps to index 0.
            ComboFillDirection.SelectedIndex = If(source.FillDirection = OMRTableFillDirection.DownThenAcross, 1, 0)
            ComboHorizontalOrder.SelectedIndex = GetHorizontalOrderIndex(source.HorizontalOrder)
            NumericOuterLineWidth.Value = ClampDecimal(CDec(source.OuterLineWidthMm), NumericOuterLineWidth.Minimum, NumericOuterLineWidth.Maximum)
            NumericInnerLineWidth.Value = ClampDecimal(CDec(source.InnerLineWidthMm), NumericInnerLineWidth.Minimum, NumericInnerLineWidth.Maximum)
            ComboLineStyle.SelectedIndex = GetLineStyleIndex(source.LineStyle)
            ' Colors are stored as ARGB integers in the template and rebuilt with Color.FromArgb;
            ' the button previews are refreshed after suppression ends.
            _lineColor = Color.FromArgb(source.LineColorArgb)
            CheckFillEnabled.Checked = source.FillEnabled
            _fillColor = Color.FromArgb(source.FillColorArgb)
            ButtonFillColor.Enabled = source.FillEnabled
            ' Adds the template's font to the list if it is not installed, so a saved font name is
            ' kept rather than replaced. A blank name leaves the current selection unchanged.
            EnsureFontFamilyAvailable(source.FontFamily)
            Dim fontIndex As Integer = ComboFontFamily.FindStringExact(source.FontFamily)
            If fontIndex >= 0 Then
                ComboFontFamily.SelectedIndex = fontIndex
            End If
            NumericFontSize.Value = ClampDecimal(CDec(source.FontSizePt), NumericFontSize.Minimum, NumericFontSize.Maximum)
            CheckBold.Checked = source.IsBold
            CheckItalic.Checked = source.IsItalic
            _textColor = Color.FromArgb(source.TextColorArgb)
            ComboTextDirection.SelectedIndex = GetTextDirectionIndex(source.TextDirection)
            CheckAutoFitText.Checked = source.AutoFitText
            ComboHorizontalAlignment.SelectedIndex = GetHorizontalAlignmentIndex(source.HorizontalAlignment)
            ComboVerticalAlignment.SelectedIndex = GetVerticalAlignmentIndex(source.VerticalAlignment)
            NumericCellPadding.Value = ClampDecimal(CDec(source.CellPaddingMm), NumericCellPadding.Minimum, NumericCellPadding.Maximum)
        Finally
            _suppressControlEvents = False
        End Try

        RebuildCellGrid()
        ' Uses the template's own fill direction, which matches the combo set above, so the texts
        ' land where they were captured from.
        ApplySequentialCellTexts(source.CellTexts, source.FillDirection)
        RefreshColorButtons()
        UpdateAutoFillNumericState()
        UpdateBubbleGridMatchUserInterface()
    End Sub

    ''' <summary>
    ''' Keeps a value within bounds before it is assigned to a NumericUpDown, which would throw on
    ''' an out-of-range Value.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Decimal, minimum As Decimal, maximum As Decimal) As Decimal
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    Private Sub EnsureFontFamilyAvailable(fontFamilyName As String)
        Dim normalizedFontFamilyName As String = If(fontFamilyName, String.Empty).Trim()
        If normalizedFontFamilyName.Length = 0 Then
            Return
        End If

        If ComboFontFamily.FindStringExact(normalizedFontFamilyName) < 0 Then
            ComboFontFamily.Items.Add(normalizedFontFamilyName)
        End If
    End Sub

    ''' <summary>
    ''' Clears every cell, then writes values in fill order using the grid's actual shape, stopping
    ''' early when the list runs out. Example: 5 values in a 3×3 grid across rows fill the first row
    ''' and the first two cells of the second, leaving the rest empty. Null values become empty
    ''' strings, and values past the cell count are ignored.
    ''' </summary>
    Private Sub ApplySequentialCellTexts(values As IList(Of String), fillDirection As OMRTableFillDirection)
        ClearAllCellValues()
        If values Is Nothing Then
            Return
        End If

        Dim sequenceIndex As Integer = 0
        Dim rowCountValue As Integer = DataGridCells.Rows.Count
        Dim columnCountValue As Integer = DataGridCells.Columns.Count
        If fillDirection = OMRTableFillDirection.DownThenAcross Then
            For columnIndex As Integer = 0 To columnCountValue - 1
                For rowIndex As Integer = 0 To rowCountValue - 1
                    If sequenceIndex >= values.Count Then
                        Return
                    End If
                    DataGridCells.Rows(rowIndex).Cells(columnIndex).Value = If(values(sequenceIndex), String.Empty)
                    sequenceIndex += 1
                Next
            Next
        Else
            For rowIndex As Integer = 0 To rowCountValue - 1
                For columnIndex As Integer = 0 To columnCountValue - 1
                    If sequenceIndex >= values.Count Then
                        Return
                    End If
                    DataGridCells.Rows(rowIndex).Cells(columnIndex).Value = If(values(sequenceIndex), String.Empty)
                    sequenceIndex += 1
                Next
            Next
        End If
    End Sub

    Private Sub ClearAllCellValues()
        For rowIndex As Integer = 0 To DataGridCells.Rows.Count - 1
            For columnIndex As Integer = 0 To DataGridCells.Columns.Count - 1
                DataGridCells.Rows(rowIndex).Cells(columnIndex).Value = String.Empty
            Next
        Next
    End Sub

    ''' <summary>
    ''' Only the enabled state of start, end and step depends on the fill type.
    ''' </summary>
    Private Sub ComboAutoFillType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        UpdateAutoFillNumericState()
    End Sub

    ''' <summary>
    ''' Start, end and step apply only to numbers (index 0) and Roman numerals (index 5); the letter
    ''' lists and the custom list ignore them.
    ''' </summary>
    Private Sub UpdateAutoFillNumericState()
        Dim needsRange As Boolean = ComboAutoFillType.SelectedIndex = 0 OrElse ComboAutoFillType.SelectedIndex = 5
        NumericAutoStart.Enabled = needsRange
        NumericAutoEnd.Enabled = needsRange
        NumericAutoStep.Enabled = needsRange
    End Sub

    ''' <summary>
    ''' A Nothing result means the custom-list prompt was cancelled, and the grid is left as it was.
    ''' Any other list replaces all cell text, including an empty list, which clears the grid.
    ''' </summary>
    Private Sub ButtonAutoFill_Click(sender As Object, e As EventArgs)
        DataGridCells.EndEdit()
        Dim values As List(Of String) = BuildAutoFillValues()
        If values IsNot Nothing Then
            ApplySequentialCellTexts(values, ResolveFillDirection())
        End If
    End Sub

    Private Sub ButtonClearCells_Click(sender As Object, e As EventArgs)
        DataGridCells.EndEdit()
        ClearAllCellValues()
    End Sub

    Private Function BuildAutoFillValues() As List(Of String)
        ' Never below 1, so every generator has room for at least one value.
        Dim totalCells As Integer = Math.Max(1, Convert.ToInt32(NumericRows.Value) * Convert.ToInt32(NumericColumns.Value))

        Select Case ComboAutoFillType.SelectedIndex
            Case 0
                Return BuildIntegerSequence(totalCells, False)
            Case 1
                ' Fixed letter list for index 1. Cells past the end of the list stay empty because
                ' CopySequenceToCapacity does not repeat.
                Return CopySequenceToCapacity(New String() {
                                              ChrW(&H627), ChrW(&H628), ChrW(&H62A), ChrW(&H62B), ChrW(&H62C), ChrW(&H62D), ChrW(&H62E),
                                              ChrW(&H62F), ChrW(&H630), ChrW(&H631), ChrW(&H632), ChrW(&H633), ChrW(&H634), ChrW(&H635),
                                              ChrW(&H636), ChrW(&H637), ChrW(&H638), ChrW(&H639), ChrW(&H63A), ChrW(&H641), ChrW(&H642),
                                              ChrW(&H643), ChrW(&H644), ChrW(&H645), ChrW(&H646), ChrW(&H647), ChrW(&H648), ChrW(&H64A)
                                          }, totalCells)
            Case 2
                ' Fixed letter list for index 2, truncated to the cell count the same way.
                Return CopySequenceToCapacity(New String() {
                                              ChrW(&H627), ChrW(&H628), ChrW(&H67E), ChrW(&H62A), ChrW(&H62B), ChrW(&H62C), ChrW(&H686),
                                              ChrW(&H62D), ChrW(&H62E), ChrW(&H62F), ChrW(&H630), ChrW(&H631), ChrW(&H632), ChrW(&H698),
                                              ChrW(&H633), ChrW(&H634), ChrW(&H635), ChrW(&H636), ChrW(&H637), ChrW(&H638), ChrW(&H639),
                                              ChrW(&H63A), ChrW(&H641), ChrW(&H642), ChrW(&H6A9), ChrW(&H6AF), ChrW(&H644), ChrW(&H645),
                                              ChrW(&H646), ChrW(&H648), ChrW(&H647), ChrW(&H6CC)
                                          }, totalCells)
            Case 3
                Return CopySequenceToCapacity(BuildEnglishAlphabet(True), totalCells)
            Case 4
                Return CopySequenceToCapacity(BuildEnglishAlphabet(False), totalCells)
            Case 5
                Return BuildIntegerSequence(totalCells, True)
            Case 6
                ' The prompt is shown on every Fill click with this type selected; nothing from an
                ' earlier custom list is kept.
                Dim customText As String = String.Empty
                If Not PromptForCustomList(customText) Then
                    Return Nothing
                End If

                Return ParseCustomList(customText, totalCells)
            ' An unselected type yields an empty list, which clears the grid.
            Case Else
                Return New List(Of String)()
        End Select
    End Function

    ''' <summary>
    ''' Produces start, start±step, … up to and including end, counting down when end is below
    ''' start, and stops early at capacity. Example: start 1, end 9, step 2 on a 9-cell table gives
    ''' 1, 3, 5, 7, 9 and leaves 4 cells empty. Start 10, end 1, step 3 gives 10, 7, 4, 1.
    ''' </summary>
    Private Function BuildIntegerSequence(capacity As Integer, useRomanNumerals As Boolean) As List(Of String)
        Dim results As New List(Of String)()
        Dim startValue As Integer = Convert.ToInt32(NumericAutoStart.Value)
        Dim endValue As Integer = Convert.ToInt32(NumericAutoEnd.Value)
        ' The step is at least 1, so the loop always moves toward end and terminates.
        Dim stepValue As Integer = Math.Max(1, Convert.ToInt32(NumericAutoStep.Value))
        Dim direction As Integer = If(endValue >= startValue, stepValue, -stepValue)
        Dim value As Integer = startValue

        While results.Count < capacity
            If direction > 0 AndAlso value > endValue Then
                Exit While
            End If

            If direction < 0 AndAlso value < endValue Then
                Exit While
            End If

            If useRomanNumerals Then
                results.Add(FormatRomanValue(value))
            Else
                results.Add(value.ToString(CultureInfo.InvariantCulture))
            End If

            value += direction
        End While

        Return results
    End Function

    ''' <summary>
    ''' Builds 26 single-letter strings by adding 0–25 to the character code of A or a.
    ''' </summary>
    Private Shared Function BuildEnglishAlphabet(upperCase As Boolean) As String()
        Dim values(25) As String
        For index As Integer = 0 To 25
            Dim baseCode As Integer = If(upperCase, 65, 97)
            values(index) = ChrW(baseCode + index).ToString()
        Next
        Return values
    End Function

    ''' <summary>
    ''' Copies at most capacity values and never wraps around. A 40-cell table filled from a
    ''' 26-letter list gets 26 values and 14 empty cells.
    ''' </summary>
    Private Shared Function CopySequenceToCapacity(source As IEnumerable(Of String), capacity As Integer) As List(Of String)
        Dim results As New List(Of String)()
        For Each value As String In source
            If results.Count >= capacity Then
                Exit For
            End If
            results.Add(If(value, String.Empty))
        Next
        Return results
    End Function

    ''' <summary>
    ''' Uses greedy subtraction over the value/symbol pairs, largest first. Example: 1994 takes M
    ''' (994 left), CM (94), XC (4) and IV, giving MCMXCIV. Zero returns "0", negatives get a
    ''' leading minus (-14 gives -XIV), and magnitudes above 3999 fall back to plain digits.
    ''' </summary>
    Private Shared Function FormatRomanValue(value As Integer) As String
        If value = 0 Then
            Return "0"
        End If

        Dim prefix As String = If(value < 0, "-", String.Empty)
        Dim remaining As Integer = Math.Abs(value)
        If remaining > 3999 Then
            Return value.ToString(CultureInfo.InvariantCulture)
        End If

        Dim values() As Integer = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim symbols() As String = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim builder As New StringBuilder()

        For index As Integer = 0 To values.Length - 1
            While remaining >= values(index)
                builder.Append(symbols(index))
                remaining -= values(index)
            End While
        Next

        Return prefix & builder.ToString()
    End Function

    ''' <summary>
    ''' Removes carriage returns and splits on line feeds, then splits any line containing a tab
    ''' into its tab-separated parts; every entry is trimmed. Blank lines are kept as empty cells,
    ''' so the lines "A&lt;tab&gt;B", "", "C" give A, B, empty, C, and a trailing newline adds a
    ''' final empty entry. Parsing stops once capacity entries exist, even in the middle of a line.
    ''' </summary>
    Private Shared Function ParseCustomList(rawText As String, capacity As Integer) As List(Of String)
        Dim results As New List(Of String)()
        Dim lines() As String = (If(rawText, String.Empty)).Replace(ChrW(13), String.Empty).Split(ChrW(10))

        For Each lineText As String In lines
            If results.Count >= capacity Then
                Exit For
            End If

            If lineText.Contains(ChrW(9)) Then
                Dim parts() As String = lineText.Split(ChrW(9))
                For Each partText As String In parts
                    If results.Count >= capacity Then
                        Exit For
                    End If
                    results.Add(partText.Trim())
                Next
            Else
                results.Add(lineText.Trim())
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Shows a modal text-box dialog. customText is assigned only when the user presses OK, and the
    ''' result tells the caller whether to go on.
    ''' </summary>
    Private Function PromptForCustomList(ByRef customText As String) As Boolean
        Using dialog As New Form()
            dialog.Text = Loc("CustomCellList", "Custom Cell List")
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.Sizable
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(430, 300)
            dialog.MinimumSize = New Size(360, 240)
            dialog.Font = Font

            Dim dialogLayout As New TableLayoutPanel()
            dialogLayout.Dock = DockStyle.Fill
            dialogLayout.ColumnCount = 1
            dialogLayout.RowCount = 3
            dialogLayout.Padding = New Padding(8)
            With dialogLayout
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                .RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
            End With

            Dim helpLabel As New Label()
            helpLabel.Text = Loc("EnterOneValuePerLineTabSeparatedValuesAreAlsoAccepted", "Enter one value per line. Tab-separated values are also accepted.")
            helpLabel.Dock = DockStyle.Fill
            helpLabel.TextAlign = ContentAlignment.MiddleLeft

            Dim listTextBox As New TextBox()
            listTextBox.Dock = DockStyle.Fill
            listTextBox.Multiline = True
            listTextBox.ScrollBars = ScrollBars.Both
            listTextBox.AcceptsReturn = True
            ' Tabs can be typed, so tab-separated rows entered here reach ParseCustomList intact.
            ' AcceptsReturn lets Enter insert line breaks instead of pressing OK.
            listTextBox.AcceptsTab = True
            listTextBox.WordWrap = False

            Dim buttonStrip As New FlowLayoutPanel()
            buttonStrip.Dock = DockStyle.Fill
            buttonStrip.FlowDirection = FlowDirection.RightToLeft
            buttonStrip.WrapContents = False
            buttonStrip.Padding = New Padding(0, 5, 0, 0)

            Dim okButton As New Button()
            okButton.Text = "OK"
            okButton.DialogResult = DialogResult.OK
            okButton.MinimumSize = New Size(82, 28)
            okButton.AutoSize = True

            Dim dialogCancelButton As New Button()
            dialogCancelButton.Text = Loc("Cancel", "Cancel")
            dialogCancelButton.DialogResult = DialogResult.Cancel
            dialogCancelButton.MinimumSize = New Size(82, 28)
            dialogCancelButton.AutoSize = True

            buttonStrip.Controls.Add(okButton)
            buttonStrip.Controls.Add(dialogCancelButton)
            dialogLayout.Controls.Add(helpLabel, 0, 0)
            dialogLayout.Controls.Add(listTextBox, 0, 1)
            dialogLayout.Controls.Add(buttonStrip, 0, 2)
            dialog.AcceptButton = okButton
            dialog.CancelButton = dialogCancelButton
            dialog.Controls.Add(dialogLayout)

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            customText = listTextBox.Text
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Loads the chosen preset into all controls. A record without a table is ignored, but the
    ''' buttons are still updated.
    ''' </summary>
    Private Sub ComboPreset_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _suppressControlEvents Then
            Return
        End If

        Dim presetRecord As TablePresetRecord = GetSelectedPresetRecord()
        If presetRecord IsNot Nothing AndAlso presetRecord.Table IsNot Nothing Then
            LoadTableIntoControls(presetRecord.Table)
        End If
        UpdatePresetButtons()
    End Sub

    ''' <summary>
    ''' Clears the preset selection without triggering a load, then resets the controls to defaults
    ''' with an empty grid and the auto-fill end set to the default cell count.
    ''' </summary>
    Private Sub ButtonPresetNew_Click(sender As Object, e As EventArgs)
        _suppressControlEvents = True
        Try
            ComboPreset.SelectedIndex = -1
        Finally
            _suppressControlEvents = False
        End Try

        ApplyDefaults()
        RebuildCellGrid()
        ClearAllCellValues()
        NumericAutoEnd.Value = _lastCellCount
        UpdatePresetButtons()
    End Sub

    ''' <summary>
    ''' With no preset selected, Save behaves like Save As. Otherwise the selected record's table is
    ''' replaced by a copy of the current controls, the file is rewritten and the same name is
    ''' selected again.
    ''' </summary>
    Private Sub ButtonPresetSave_Click(sender As Object, e As EventArgs)
        Dim presetRecord As TablePresetRecord = GetSelectedPresetRecord()
        If presetRecord Is Nothing Then
            SavePresetAsNewName()
            Return
        End If

        DataGridCells.EndEdit()
        presetRecord.Table = CloneTableTemplate(CreateTableTemplateFromControls())
        SavePresetLibrary()
        RefreshPresetCombo(presetRecord.Name)
    End Sub

    Private Sub ButtonPresetSaveAs_Click(sender As Object, e As EventArgs)
        SavePresetAsNewName()
    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button. On Yes the record is removed, the file
    ''' is rewritten and the selection is cleared.
    ''' </summary>
    Private Sub ButtonPresetDelete_Click(sender As Object, e As EventArgs)
        Dim presetRecord As TablePresetRecord = GetSelectedPresetRecord()
        If presetRecord Is Nothing Then
            Return
        End If

        Dim answer As DialogResult = MessageBox.Show(
            Me,
            Loc("DeleteTheSavedTablePreset", "Delete the saved Table preset '") & presetRecord.Name & Loc("Text2", "'?"),
            Loc("DeleteTablePreset", "Delete Table Preset"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)

        If answer = DialogResult.Yes Then
            _presets.Remove(presetRecord)
            SavePresetLibrary()
            RefreshPresetCombo(String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Prompts for a name prefilled with the selected preset's name, trims it and ignores blank
    ''' input. A name matching an existing preset case-insensitively asks before overwriting. On
    ''' overwrite the record also takes the newly typed casing, so saving "grid" over "Grid" renames
    ''' it to "grid".
    ''' </summary>
    Private Sub SavePresetAsNewName()
        Dim initialName As String = String.Empty
        Dim selectedPreset As TablePresetRecord = GetSelectedPresetRecord()
        If selectedPreset IsNot Nothing Then
            initialName = selectedPreset.Name
        End If

        Dim resolvedName As String = String.Empty
        If Not PromptForPresetName(initialName, resolvedName) Then
            Return
        End If

        resolvedName = resolvedName.Trim()
        If resolvedName.Length = 0 Then
            Return
        End If

        Dim existingPreset As TablePresetRecord = FindPresetByName(resolvedName)
        If existingPreset IsNot Nothing AndAlso
           MessageBox.Show(Me,
                           Loc("APresetNamed", "A preset named '") & resolvedName & Loc("AlreadyExistsOverwriteIt", "' already exists. Overwrite it?"),
                           Loc("SaveTablePreset", "Save Table Preset"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        DataGridCells.EndEdit()
        ' Stored as a copy so the library owns its own cell text list.
        Dim template As OMRTableLayoutItem = CloneTableTemplate(CreateTableTemplateFromControls())
        If existingPreset Is Nothing Then
            existingPreset = New TablePresetRecord() With {
                .Name = resolvedName,
                .Table = template
            }
            _presets.Add(existingPreset)
        Else
            existingPreset.Name = resolvedName
            existingPreset.Table = template
        End If

        SavePresetLibrary()
        RefreshPresetCombo(resolvedName)
    End Sub

    ''' <summary>
    ''' Fixed-size modal name prompt limited to 80 characters; presetName is set only when Save is
    ''' pressed.
    ''' </summary>
    Private Function PromptForPresetName(initialValue As String, ByRef presetName As String) As Boolean
        Using dialog As New Form()
            dialog.Text = Loc("SaveTablePresetAs", "Save Table Preset As")
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(380, 118)
            dialog.Font = Font

            Dim nameLabel As New Label()
            nameLabel.Text = Loc("PresetName", "Preset name")
            nameLabel.AutoSize = True
            nameLabel.Location = New Point(12, 14)

            Dim nameTextBox As New TextBox()
            nameTextBox.Text = If(initialValue, String.Empty)
            nameTextBox.Location = New Point(12, 36)
            nameTextBox.Width = 354
            nameTextBox.MaxLength = 80

            Dim saveButton As New Button()
            saveButton.Text = Loc("Save", "Save")
            saveButton.DialogResult = DialogResult.OK
            saveButton.Location = New Point(198, 76)
            saveButton.Size = New Size(82, 28)

            Dim dialogCancelButton As New Button()
            dialogCancelButton.Text = Loc("Cancel", "Cancel")
            dialogCancelButton.DialogResult = DialogResult.Cancel
            dialogCancelButton.Location = New Point(284, 76)
            dialogCancelButton.Size = New Size(82, 28)

            dialog.Controls.Add(nameLabel)
            dialog.Controls.Add(nameTextBox)
            dialog.Controls.Add(saveButton)
            dialog.Controls.Add(dialogCancelButton)
            dialog.AcceptButton = saveButton
            dialog.CancelButton = dialogCancelButton
            nameTextBox.SelectAll()

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            presetName = nameTextBox.Text
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Reads the preset file if it exists. A missing file gives an empty library and is not treated
    ''' as a failure. Entries that are null, nameless or without a table are skipped, and names are
    ''' trimmed. IO, access and JSON failures keep whatever was already added and mark the load as
    ''' failed, so a later save asks before replacing the file.
    ''' </summary>
    Private Sub LoadPresetLibrary()
        _presets.Clear()

        Try
            Dim filePath As String = GetPresetFilePath(False)
            If Not File.Exists(filePath) Then
                RefreshPresetCombo(String.Empty)
                Return
            End If

            Dim loadedPresets As List(Of TablePresetRecord) = JsonSerializer.Deserialize(Of List(Of TablePresetRecord))(File.ReadAllText(filePath))
            If loadedPresets IsNot Nothing Then
                For Each presetItem As TablePresetRecord In loadedPresets
                    If presetItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(presetItem.Name) AndAlso presetItem.Table IsNot Nothing Then
                        presetItem.Name = presetItem.Name.Trim()
                        _presets.Add(presetItem)
                    End If
                Next
            End If
        Catch ex As IOException
            _presetLoadFailed = True
        Catch ex As UnauthorizedAccessException
            _presetLoadFailed = True
        Catch ex As JsonException
            _presetLoadFailed = True
        End Try

        RefreshPresetCombo(String.Empty)
    End Sub

    ''' <summary>
    ''' Sorts the library and writes it whole as indented JSON, creating the folder if needed. If
    ''' the last load failed, the user must confirm first, since the write replaces the unread file.
    ''' Write errors are shown in a message box, and the in-memory list keeps its changes either
    ''' way.
    ''' </summary>
    Private Sub SavePresetLibrary()
        If _presetLoadFailed AndAlso
           MessageBox.Show(Me,
                           Loc("SavedTablePresetsCouldNotBeRead", "The saved Table presets could not be read. Saving now will replace the preset file. Continue?"),
                           Loc("TablePresets", "Table Presets"),
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Try
            SortPresetsByName()
            Dim filePath As String = GetPresetFilePath(True)
            Dim options As New JsonSerializerOptions() With {.WriteIndented = True}
            Dim serialized As String = JsonSerializer.Serialize(_presets, options)
            File.WriteAllText(filePath, serialized)
            _presetLoadFailed = False
        Catch ex As IOException
            MessageBox.Show(Me, Loc("UnableToSaveTablePresets", "Unable to save Table presets.") & Environment.NewLine & ex.Message, Loc("TablePresets", "Table Presets"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show(Me, Loc("WindowsDeniedAccessWhileSavingTablePresets", "Windows denied access while saving Table presets.") & Environment.NewLine & ex.Message, Loc("TablePresets", "Table Presets"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The folder is created only when writing; reading only checks whether the file exists.
    ''' </summary>
    Private Shared Function GetPresetFilePath(createDirectory As Boolean) As String
        Dim directoryPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), PresetDirectoryName)
        If createDirectory Then
            Directory.CreateDirectory(directoryPath)
        End If
        Return Path.Combine(directoryPath, PresetFileName)
    End Function

    ''' <summary>
    ''' Refills the combo from the sorted library with events suppressed, then selects the entry
    ''' matching selectedName case-insensitively. Nothing is selected when the name is blank or not
    ''' found.
    ''' </summary>
    Private Sub RefreshPresetCombo(selectedName As String)
        SortPresetsByName()
        _suppressControlEvents = True
        Try
            ComboPreset.Items.Clear()
            For Each presetItem As TablePresetRecord In _presets
                ComboPreset.Items.Add(presetItem.Name)
            Next
            ComboPreset.SelectedIndex = -1
            If Not String.IsNullOrWhiteSpace(selectedName) Then
                For presetIndex As Integer = 0 To ComboPreset.Items.Count - 1
                    If String.Equals(ComboPreset.Items(presetIndex).ToString(), selectedName, StringComparison.OrdinalIgnoreCase) Then
                        ComboPreset.SelectedIndex = presetIndex
                        Exit For
                    End If
                Next
            End If
        Finally
            _suppressControlEvents = False
        End Try
        UpdatePresetButtons()
    End Sub

    ''' <summary>
    ''' Culture-aware, case-insensitive order; a null record sorts as an empty name.
    ''' </summary>
    Private Sub SortPresetsByName()
        _presets.Sort(Function(firstPreset As TablePresetRecord, secondPreset As TablePresetRecord) StringComparer.CurrentCultureIgnoreCase.Compare(If(firstPreset Is Nothing, String.Empty, firstPreset.Name), If(secondPreset Is Nothing, String.Empty, secondPreset.Name)))
    End Sub

    ''' <summary>
    ''' Maps the selected combo text back to a record by name; an invalid index gives Nothing.
    ''' </summary>
    Private Function GetSelectedPresetRecord() As TablePresetRecord
        If ComboPreset.SelectedIndex < 0 OrElse ComboPreset.SelectedIndex >= ComboPreset.Items.Count Then
            Return Nothing
        End If
        Return FindPresetByName(ComboPreset.SelectedItem.ToString())
    End Function

    ''' <summary>
    ''' Trimmed, ordinal case-insensitive lookup that returns the first match.
    ''' </summary>
    Private Function FindPresetByName(nameValue As String) As TablePresetRecord
        Dim normalizedName As String = If(nameValue, String.Empty).Trim()
        For Each presetItem As TablePresetRecord In _presets
            If presetItem IsNot Nothing AndAlso String.Equals(presetItem.Name, normalizedName, StringComparison.OrdinalIgnoreCase) Then
                Return presetItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Save stays enabled because without a selection it falls back to Save As; Delete needs a
    ''' selected record.
    ''' </summary>
    Private Sub UpdatePresetButtons()
        Dim hasSelection As Boolean = (GetSelectedPresetRecord() IsNot Nothing)
        ButtonPresetSave.Enabled = True
        ButtonPresetDelete.Enabled = hasSelection
    End Sub

    ''' <summary>
    ''' Each Resolve/Get pair converts a combo index to an enum and back, keeping combos and
    ''' template in step. Any unknown index or value maps to the default item.
    ''' </summary>
    Private Function ResolveTableOrientation() As OMRTableOrientation
        Return If(ComboOrientation.SelectedIndex = 1, OMRTableOrientation.Horizontal, OMRTableOrientation.Vertical)
    End Function

    Private Shared Function GetTableOrientationIndex(value As OMRTableOrientation) As Integer
        Return If(value = OMRTableOrientation.Horizontal, 1, 0)
    End Function

    Private Function ResolveHorizontalOrder() As OMRTableHorizontalOrder
        Return If(ComboHorizontalOrder.SelectedIndex = 1, OMRTableHorizontalOrder.RightToLeft, OMRTableHorizontalOrder.LeftToRight)
    End Function

    Private Shared Function GetHorizontalOrderIndex(value As OMRTableHorizontalOrder) As Integer
        Return If(value = OMRTableHorizontalOrder.RightToLeft, 1, 0)
    End Function

    Private Function ResolveTextDirection() As OMRTextDirection
        Select Case ComboTextDirection.SelectedIndex
            Case 1
                Return OMRTextDirection.LeftToRight
            Case 2
                Return OMRTextDirection.RightToLeft
            Case Else
                Return OMRTextDirection.Automatic
        End Select
    End Function

    Private Shared Function GetTextDirectionIndex(value As OMRTextDirection) As Integer
        Select Case value
            Case OMRTextDirection.LeftToRight
                Return 1
            Case OMRTextDirection.RightToLeft
                Return 2
            Case Else
                Return 0
        End Select
    End Function

    Private Function ResolveFillDirection() As OMRTableFillDirection
        Return If(ComboFillDirection.SelectedIndex = 1, OMRTableFillDirection.DownThenAcross, OMRTableFillDirection.AcrossThenDown)
    End Function

    Private Function ResolveLineStyle() As OMRLineStyle
        Select Case ComboLineStyle.SelectedIndex
            Case 1
                Return OMRLineStyle.Dash
            Case 2
                Return OMRLineStyle.Dot
            Case 3
                Return OMRLineStyle.DashDot
            Case Else
                Return OMRLineStyle.Solid
        End Select
    End Function

    Private Shared Function GetLineStyleIndex(style As OMRLineStyle) As Integer
        Select Case style
            Case OMRLineStyle.Dash
                Return 1
            Case OMRLineStyle.Dot
                Return 2
            Case OMRLineStyle.DashDot
                Return 3
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Index 0 is Left and 2 is Right; anything else is Center, which matches the default index 1.
    ''' </summary>
    Private Function ResolveHorizontalAlignment() As OMRTableHorizontalAlignment
        Select Case ComboHorizontalAlignment.SelectedIndex
            Case 0
                Return OMRTableHorizontalAlignment.Left
            Case 2
                Return OMRTableHorizontalAlignment.Right
            Case Else
                Return OMRTableHorizontalAlignment.Center
        End Select
    End Function

    Private Shared Function GetHorizontalAlignmentIndex(value As OMRTableHorizontalAlignment) As Integer
        Select Case value
            Case OMRTableHorizontalAlignment.Left
                Return 0
            Case OMRTableHorizontalAlignment.Right
                Return 2
            Case Else
                Return 1
        End Select
    End Function

    Private Function ResolveVerticalAlignment() As OMRTableVerticalAlignment
        Select Case ComboVerticalAlignment.SelectedIndex
            Case 0
                Return OMRTableVerticalAlignment.Top
            Case 2
                Return OMRTableVerticalAlignment.Bottom
            Case Else
                Return OMRTableVerticalAlignment.Middle
        End Select
    End Function

    Private Shared Function GetVerticalAlignmentIndex(value As OMRTableVerticalAlignment) As Integer
        Select Case value
            Case OMRTableVerticalAlignment.Top
                Return 0
            Case OMRTableVerticalAlignment.Bottom
                Return 2
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Field-by-field copy that keeps Id and gives the copy its own CellTexts list, so later edits
    ''' to one do not show in the other. A null list becomes an empty one.
    ''' </summary>
    Private Shared Function CloneTableTemplate(source As OMRTableLayoutItem) As OMRTableLayoutItem
        If source Is Nothing Then
            Return Nothing
        End If

        Return New OMRTableLayoutItem() With {
            .Id = source.Id,
            .Name = source.Name,
            .LeftMm = source.LeftMm,
            .TopMm = source.TopMm,
            .WidthMm = source.WidthMm,
            .HeightMm = source.HeightMm,
            .RowCount = source.RowCount,
            .ColumnCount = source.ColumnCount,
            .Orientation = source.Orientation,
            .FillDirection = source.FillDirection,
            .HorizontalOrder = source.HorizontalOrder,
            .CellTexts = If(source.CellTexts Is Nothing, New List(Of String)(), New List(Of String)(source.CellTexts)),
            .OuterLineWidthMm = source.OuterLineWidthMm,
            .InnerLineWidthMm = source.InnerLineWidthMm,
            .LineStyle = source.LineStyle,
            .LineColorArgb = source.LineColorArgb,
            .FillEnabled = source.FillEnabled,
            .FillColorArgb = source.FillColorArgb,
            .FontFamily = source.FontFamily,
            .FontSizePt = source.FontSizePt,
            .IsBold = source.IsBold,
            .IsItalic = source.IsItalic,
            .TextColorArgb = source.TextColorArgb,
            .TextDirection = source.TextDirection,
            .AutoFitText = source.AutoFitText,
            .HorizontalAlignment = source.HorizontalAlignment,
            .VerticalAlignment = source.VerticalAlignment,
            .CellPaddingMm = source.CellPaddingMm,
            .Opacity = source.Opacity,
            .IsVisible = source.IsVisible,
            .IsLocked = source.IsLocked,
            .ZIndex = source.ZIndex
        }
    End Function

    ''' <summary>
    ''' Shape serialized into the preset file: a name and the stored table template.
    ''' </summary>
    Private NotInheritable Class TablePresetRecord
        Public Property Name As String = String.Empty
        Public Property Table As OMRTableLayoutItem
    End Class

End Class
