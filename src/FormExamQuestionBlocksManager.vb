' Runs a Windows Forms window where the user picks an exam-sheet version and then lists, adds,
' changes or deletes the question blocks stored under it, through repository calls brought in by
' the Imports. The constructor builds every control in code and then wires the handlers. The Load
' handler fills the version combo, selects the first entry, loads its blocks and resets the
' editor. Choosing a grid row copies that block into the editor and records its ID in
' _selectedQuestionBlockID, which decides whether Add or Update/Delete is offered; Clear and each
' successful write return to new-block mode. The flags _isLoadingData and _isLoadingEditor are
' raised around changes made by code so the selection handlers ignore them, and editing is allowed
' only while the chosen version is neither locked nor archived.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports OMRSheetDesigner.ExamSheetVersionRecord
Imports OMRSheetDesigner.ExamSheetVersionRepository
Imports OMRSheetDesigner.ExamQuestionBlockRecord
Imports OMRSheetDesigner.ExamQuestionBlockRepository

''' <summary>
''' Provides the exam-question-block management window.
'''
''' It allows the teacher to select an exam-sheet version, review the question
''' blocks assigned to that version, and create, update, delete, or clear blocks.
'''
''' The window uses repositories only.
''' It does not perform raw SQLite access directly.
''' </summary>
Public Partial Class FormExamQuestionBlocksManager
    Inherits Form

    ''' <summary>
    ''' The comparison is ordinal, so only the exact casing "Archived" marks a version as read-only.
    ''' DisplaySelectedVersionState and CanModifySelectedVersion both use this value.
    ''' </summary>
    Private Const SelectionStatusArchived As String =
        "Archived"

    ''' <summary>
    ''' ApplyQuestionTypeRules pins the option count to 2 for this type and makes it read-only. The
    ''' text must match the "TrueFalse" entry added to ComboBoxQuestionType exactly, because the
    ''' check is ordinal.
    ''' </summary>
    Private Const QuestionTypeTrueFalse As String =
        "TrueFalse"

    ''' <summary>
    ''' Holds every version the repository returned at load time. LoadExamSheetVersions replaces the
    ''' whole list, and the Load handler disables the window when it is empty.
    ''' </summary>
    Private _allVersions As New List(Of ExamSheetVersionRecord)
    ''' <summary>
    ''' Holds one combo item per entry of _allVersions. The same list instance is cleared and
    ''' refilled on each load, and its count also decides whether the version combo may be enabled.
    ''' </summary>
    Private _versionSelectionItems As New List(Of VersionSelectionItem)
    ''' <summary>
    ''' Holds the blocks of the selected version as last read from the repository. The grid,
    ''' FindBlockByID and the next-start-question calculation all read it, so it only reflects a
    ''' write after LoadBlocksForSelectedVersion runs again.
    ''' </summary>
    Private _currentBlocks As New List(Of ExamQuestionBlockRecord)

    ''' <summary>
    ''' Holds the ID of the block shown in the editor, or 0 in new-block mode. Update and Delete
    ''' refuse to act on 0 or less; a positive value locks the version combo and disables Add.
    ''' </summary>
    Private _selectedQuestionBlockID As Integer
    ''' <summary>
    ''' Raised while the grid is rebound, so DataGridViewBlocks_SelectionChanged does not copy a row
    ''' into the editor in the middle of binding.
    ''' </summary>
    Private _isLoadingData As Boolean
    ''' <summary>
    ''' Raised while code fills the version combo or the editor fields; both combo
    ''' SelectedIndexChanged handlers return early while it is set.
    ''' </summary>
    Private _isLoadingEditor As Boolean

    ''' <summary>
    ''' Represents one item inside the exam-sheet version combo box.
    ''' </summary>
    Private NotInheritable Class VersionSelectionItem

        ''' <summary>
        ''' GetSelectedVersionRecord returns this record, so it supplies the page size, lock state,
        ''' status and ID for the current selection.
        ''' </summary>
        Public Property VersionRecord As ExamSheetVersionRecord

        ''' <summary>
        ''' The combo shows this text through DisplayMember. LoadExamSheetVersions composes it from
        ''' subject, exam title, version number, optional name and status.
        ''' </summary>
        Public Property DisplayText As String =
            String.Empty

        Public ReadOnly Property VersionID As Integer
            Get
                ' Falls back to 0 when no record is attached, which is the same value the rest of
                ' the window treats as no version.
                Return If(VersionRecord Is Nothing, 0, VersionRecord.ExamSheetVersionID)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Transport object for editor values.
    ''' It keeps validation separate from control reading.
    ''' </summary>
    Private NotInheritable Class BlockEditorValues

        ''' <summary>
        ''' Holds the combo's version for Add. The Update path sends the stored block ID instead and
        ''' never reads this value.
        ''' </summary>
        Public Property ExamSheetVersionID As Integer
        Public Property BlockOrder As Integer
        Public Property BlockTitle As String
        ''' <summary>
        ''' Defaults to the text held in SelectionStatusArchivedType, "MultipleChoice", but
        ''' ReadAndValidateEditor always overwrites it with the type selected in the combo.
        ''' </summary>
        Public Property QuestionType As String =
            SelectionStatusArchivedType
        Public Property StartQuestionNumber As Integer
        Public Property QuestionCount As Integer
        Public Property OptionCount As Integer
        Public Property ItemsPerColumn As Integer
        ''' <summary>
        ''' Positions and sizes are in millimetres. Validation lets X and Y be zero but requires
        ''' width and height to be above zero.
        ''' </summary>
        Public Property PositionXmm As Double
        Public Property PositionYmm As Double
        Public Property WidthMm As Double
        Public Property HeightMm As Double
        ''' <summary>
        ''' Never empty once validated, because blank editor text is replaced by "{}".
        ''' </summary>
        Public Property BlockDefinitionJson As String =
            "{}"

    End Class

    ''' <summary>
    ''' Supplies the default question type for BlockEditorValues. VB resolves the constant even
    ''' though it is declared after the nested class that uses it.
    ''' </summary>
    Private Const SelectionStatusArchivedType As String =
        "MultipleChoice"

#Region "Initialization"

    ''' <summary>
    ''' Initializes the question block manager window.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        ' BuildUserInterface assigns data sources, which can raise grid and combo events.
        ' WireEvents comes after it, so no handler runs while the controls are still being
        ' configured and bound.
        BuildUserInterface()

        WireEvents()

    End Sub

    ''' <summary>
    ''' Builds the user interface programmatically.
    ''' </summary>
    Private Sub BuildUserInterface()

        ' Layout is suspended while the controls are configured, then resumed with performLayout
        ' True so the whole control tree is measured once at the end.
        SuspendLayout()

        Text = "Exam Question Block Management"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        ' The fixed rows of the main table add up to 82 + 78 + 360 + 62 + 44 = 626 pixels before
        ' padding. The 720-pixel minimum leaves a little height for the grid row.
        MinimumSize = New Size(1100, 720)
        Size = New Size(1400, 900)
        AutoScaleMode = AutoScaleMode.Dpi

        ' The form font must be set before the Configure methods run, because several of them
        ' build fonts from Font.FontFamily.
        Font =
        New Font(
            "Segoe UI",
            10.0F,
            FontStyle.Regular,
            GraphicsUnit.Point
        )

        BackColor =
            SystemColors.Control

        KeyPreview =
            True

        ' Removes any controls already on the form, so the main table added below is its only
        ' direct child.
        Controls.Clear()

        ' ConfigureMainLayout runs first because each later step adds its panel into a row of
        ' TableLayoutPanelMain.
        ConfigureMainLayout()
        ConfigureHeader()
        ConfigureVersionSelection()
        ConfigureBlockEditor()
        ConfigureCommandButtons()
        ConfigureBlockGrid()
        ConfigureFooter()

        Controls.Add(TableLayoutPanelMain)

        ResumeLayout(
            performLayout:=True
        )

    End Sub

    ''' <summary>
    ''' Configures the root table layout.
    ''' </summary>
    Private Sub ConfigureMainLayout()

        TableLayoutPanelMain.Name =
            NameOf(TableLayoutPanelMain)

        TableLayoutPanelMain.Dock =
            DockStyle.Fill

        TableLayoutPanelMain.Padding =
            New Padding(12)

        TableLayoutPanelMain.ColumnCount =
            1

        ' Six rows, filled top to bottom: header (0), version selector (1), editor (2), command
        ' buttons (3), grid (4) and footer (5). The Controls.Add calls in each Configure method
        ' use these indexes.
        TableLayoutPanelMain.RowCount =
            6

        TableLayoutPanelMain.BackColor =
            SystemColors.Control

        TableLayoutPanelMain.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                100.0F
            )
        )

        ' Row styles are added in row order. Every row is fixed except the grid row, which takes
        ' 100 percent of what remains, so resizing the window only grows or shrinks the grid.
        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Absolute,
                82.0F
            )
        )

        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Absolute,
                78.0F
            )
        )

        ' 360 pixels holds the editor's six 44-pixel field rows (264 pixels) and leaves the rest
        ' for the JSON row.
        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Absolute,
                360.0F
            )
        )

        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Absolute,
                62.0F
            )
        )

        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Percent,
                100.0F
            )
        )

        TableLayoutPanelMain.RowStyles.Add(
            New RowStyle(
                SizeType.Absolute,
                44.0F
            )
        )

    End Sub

    ''' <summary>
    ''' Configures the header.
    ''' </summary>
    Private Sub ConfigureHeader()

        PanelHeader.Name =
            NameOf(PanelHeader)

        PanelHeader.Dock =
            DockStyle.Fill

        PanelHeader.Margin =
            New Padding(
                0,
                0,
                0,
                10
            )

        PanelHeader.Padding =
            New Padding(
                18,
                8,
                18,
                8
            )

        PanelHeader.BackColor =
            Color.FromArgb(
                45,
                62,
                80
            )

        LabelWindowTitle.Name =
            NameOf(LabelWindowTitle)

        LabelWindowTitle.AutoSize =
            True

        ' The header panel has no layout manager, so the title and description are placed at fixed
        ' points inside its padding.
        LabelWindowTitle.Location =
            New Point(
                18,
                8
            )

        LabelWindowTitle.Font =
        New Font(
            Font.FontFamily,
            17.0F,
            FontStyle.Bold
        )

        LabelWindowTitle.ForeColor =
            Color.White

        LabelWindowTitle.Text =
            "Exam Question Block Management"

        LabelWindowDescription.Name =
            NameOf(LabelWindowDescription)

        LabelWindowDescription.AutoSize =
            True

        LabelWindowDescription.Location =
            New Point(
                21,
                43
            )

        LabelWindowDescription.Font =
        New Font(
            Font.FontFamily,
            9.5F,
            FontStyle.Regular
        )

        LabelWindowDescription.ForeColor =
            Color.WhiteSmoke

        LabelWindowDescription.Text =
            "Create and manage question groups placed inside exam-sheet versions."

        PanelHeader.Controls.Add(
            LabelWindowDescription
        )

        PanelHeader.Controls.Add(
            LabelWindowTitle
        )

        TableLayoutPanelMain.Controls.Add(
            PanelHeader,
            0,
            0
        )

    End Sub

    ''' <summary>
    ''' Configures the exam-sheet version selection area.
    ''' </summary>
    Private Sub ConfigureVersionSelection()

        PanelVersionSelectionHost.Name =
            NameOf(PanelVersionSelectionHost)

        PanelVersionSelectionHost.Dock =
            DockStyle.Fill

        PanelVersionSelectionHost.Margin =
            New Padding(
                0,
                0,
                0,
                10
            )

        PanelVersionSelectionHost.Padding =
            New Padding(10)

        PanelVersionSelectionHost.BorderStyle =
            BorderStyle.FixedSingle

        PanelVersionSelectionHost.BackColor =
            SystemColors.Window

        TableLayoutPanelVersionSelection.Name =
            NameOf(TableLayoutPanelVersionSelection)

        TableLayoutPanelVersionSelection.Dock =
            DockStyle.Fill

        ' Five columns: caption, version combo, page-size caption, page-size box and state label.
        ' The three percent columns share the width left after the two fixed ones in a 55:20:25
        ' ratio.
        TableLayoutPanelVersionSelection.ColumnCount =
            5

        TableLayoutPanelVersionSelection.RowCount =
            1

        TableLayoutPanelVersionSelection.BackColor =
            SystemColors.Window

        TableLayoutPanelVersionSelection.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Absolute,
                190.0F
            )
        )

        TableLayoutPanelVersionSelection.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                55.0F
            )
        )

        TableLayoutPanelVersionSelection.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Absolute,
                150.0F
            )
        )

        TableLayoutPanelVersionSelection.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                20.0F
            )
        )

        TableLayoutPanelVersionSelection.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                25.0F
            )
        )

        TableLayoutPanelVersionSelection.RowStyles.Add(
            New RowStyle(
                SizeType.Percent,
                100.0F
            )
        )

        ConfigureFieldLabel(
            LabelExamSheetVersionCaption,
            "Exam Sheet Version:"
        )

        ConfigureFieldLabel(
            LabelSelectedVersionPageSizeCaption,
            "Page Size:"
        )

        ComboBoxExamSheetVersion.Name =
            NameOf(ComboBoxExamSheetVersion)

        ComboBoxExamSheetVersion.Dock =
            DockStyle.Fill

        ComboBoxExamSheetVersion.Margin =
            New Padding(
                4,
                8,
                4,
                8
            )

        ' DropDownList stops free typing, so SelectedItem is either one of the bound
        ' VersionSelectionItem objects or Nothing.
        ComboBoxExamSheetVersion.DropDownStyle =
            ComboBoxStyle.DropDownList

        ComboBoxExamSheetVersion.DisplayMember =
            NameOf(VersionSelectionItem.DisplayText)

        TextBoxSelectedVersionPageSize.Name =
            NameOf(TextBoxSelectedVersionPageSize)

        TextBoxSelectedVersionPageSize.Dock =
            DockStyle.Fill

        TextBoxSelectedVersionPageSize.Margin =
            New Padding(
                4,
                9,
                4,
                9
            )

        ' The box is read-only because the page size comes from the version record;
        ' DisplaySelectedVersionState fills it.
        TextBoxSelectedVersionPageSize.ReadOnly =
            True

        TextBoxSelectedVersionPageSize.TextAlign =
            HorizontalAlignment.Center

        TextBoxSelectedVersionPageSize.BackColor =
            Color.FromArgb(
                248,
                248,
                248
            )

        LabelSelectedVersionState.Name =
            NameOf(LabelSelectedVersionState)

        LabelSelectedVersionState.Dock =
            DockStyle.Fill

        LabelSelectedVersionState.Margin =
            New Padding(
                8,
                4,
                4,
                4
            )

        LabelSelectedVersionState.TextAlign =
            ContentAlignment.MiddleLeft

        LabelSelectedVersionState.Font =
        New Font(
            Font.FontFamily,
            9.5F,
            FontStyle.Bold
        )

        TableLayoutPanelVersionSelection.Controls.Add(
            LabelExamSheetVersionCaption,
            0,
            0
        )

        TableLayoutPanelVersionSelection.Controls.Add(
            ComboBoxExamSheetVersion,
            1,
            0
        )

        TableLayoutPanelVersionSelection.Controls.Add(
            LabelSelectedVersionPageSizeCaption,
            2,
            0
        )

        TableLayoutPanelVersionSelection.Controls.Add(
            TextBoxSelectedVersionPageSize,
            3,
            0
        )

        TableLayoutPanelVersionSelection.Controls.Add(
            LabelSelectedVersionState,
            4,
            0
        )

        PanelVersionSelectionHost.Controls.Add(
            TableLayoutPanelVersionSelection
        )

        TableLayoutPanelMain.Controls.Add(
            PanelVersionSelectionHost,
            0,
            1
        )

    End Sub

    ''' <summary>
    ''' Configures the block editor area.
    ''' </summary>
    Private Sub ConfigureBlockEditor()

        PanelEditorHost.Name =
            NameOf(PanelEditorHost)

        PanelEditorHost.Dock =
            DockStyle.Fill

        PanelEditorHost.Margin =
            New Padding(
                0,
                0,
                0,
                10
            )

        PanelEditorHost.Padding =
            New Padding(10)

        PanelEditorHost.BorderStyle =
            BorderStyle.FixedSingle

        PanelEditorHost.BackColor =
            SystemColors.Window

        TableLayoutPanelEditor.Name =
            NameOf(TableLayoutPanelEditor)

        TableLayoutPanelEditor.Dock =
            DockStyle.Fill

        TableLayoutPanelEditor.ColumnCount =
            4

        ' Seven rows: six fixed rows of label/input pairs, then a last row that stretches for the
        ' multi-line JSON box.
        TableLayoutPanelEditor.RowCount =
            7

        TableLayoutPanelEditor.BackColor =
            SystemColors.Window

        ' Columns alternate between caption and input, and the two input columns split the free
        ' width evenly, so each row holds two fields.
        TableLayoutPanelEditor.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Absolute,
                175.0F
            )
        )

        TableLayoutPanelEditor.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                50.0F
            )
        )

        TableLayoutPanelEditor.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Absolute,
                175.0F
            )
        )

        TableLayoutPanelEditor.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                50.0F
            )
        )

        ' The loop adds the six fixed rows, 0 to 5. The style added after it is the stretching
        ' seventh row.
        For rowIndex As Integer =
            0 To 5

            TableLayoutPanelEditor.RowStyles.Add(
                New RowStyle(
                    SizeType.Absolute,
                    44.0F
                )
            )

        Next

        TableLayoutPanelEditor.RowStyles.Add(
            New RowStyle(
                SizeType.Percent,
                100.0F
            )
        )

        ' Labels and inputs are configured before AddEditorControlsToLayout places them into their
        ' cells.
        ConfigureEditorLabels()
        ConfigureEditorInputs()
        AddEditorControlsToLayout()

        PanelEditorHost.Controls.Add(
            TableLayoutPanelEditor
        )

        TableLayoutPanelMain.Controls.Add(
            PanelEditorHost,
            0,
            2
        )

    End Sub

    ''' <summary>
    ''' Configures editor field labels.
    ''' </summary>
    Private Sub ConfigureEditorLabels()

        ConfigureFieldLabel(
            LabelBlockOrderCaption,
            "Block Order:"
        )

        ConfigureFieldLabel(
            LabelBlockTitleCaption,
            "Block Title:"
        )

        ConfigureFieldLabel(
            LabelQuestionTypeCaption,
            "Question Type:"
        )

        ConfigureFieldLabel(
            LabelStartQuestionNumberCaption,
            "Start Question:"
        )

        ConfigureFieldLabel(
            LabelQuestionCountCaption,
            "Question Count:"
        )

        ConfigureFieldLabel(
            LabelOptionCountCaption,
            "Option Count:"
        )

        ConfigureFieldLabel(
            LabelItemsPerColumnCaption,
            "Items Per Column:"
        )

        ConfigureFieldLabel(
            LabelPositionXCaption,
            "Position X (mm):"
        )

        ConfigureFieldLabel(
            LabelPositionYCaption,
            "Position Y (mm):"
        )

        ConfigureFieldLabel(
            LabelWidthCaption,
            "Width (mm):"
        )

        ConfigureFieldLabel(
            LabelHeightCaption,
            "Height (mm):"
        )

        ConfigureFieldLabel(
            LabelBlockDefinitionJsonCaption,
            "Block Definition JSON:"
        )

    End Sub

    ''' <summary>
    ''' Applies consistent label styling.
    ''' </summary>
    Private Shared Sub ConfigureFieldLabel(
        targetLabel As Label,
        captionText As String)

        ' Turning AutoSize off with Dock Fill makes the label fill its whole cell, so MiddleLeft
        ' centres the caption vertically beside its input.
        targetLabel.AutoSize =
            False

        targetLabel.Dock =
            DockStyle.Fill

        targetLabel.Margin =
            New Padding(4)

        targetLabel.TextAlign =
            ContentAlignment.MiddleLeft

        ' Each call builds a separate Font and names the family directly instead of taking it from
        ' the form.
        targetLabel.Font =
        New Font(
            "Segoe UI",
            10.0F,
            FontStyle.Bold
        )

        targetLabel.Text =
            captionText

    End Sub

    ''' <summary>
    ''' Configures editor input controls.
    ''' </summary>
    Private Sub ConfigureEditorInputs()

        ConfigureSingleLineEditorTextBox(
            TextBoxBlockOrder,
            NameOf(TextBoxBlockOrder),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxBlockTitle,
            NameOf(TextBoxBlockTitle),
            rightAligned:=False
        )

        ' Overrides the 30-character limit that ConfigureSingleLineEditorTextBox gave the title
        ' box in the call above. It must stay after that call, or the limit would be set back to
        ' 30.
        TextBoxBlockTitle.MaxLength =
            250

        ComboBoxQuestionType.Name =
            NameOf(ComboBoxQuestionType)

        ComboBoxQuestionType.Dock =
            DockStyle.Fill

        ComboBoxQuestionType.Margin =
            New Padding(
                4,
                7,
                4,
                7
            )

        ComboBoxQuestionType.DropDownStyle =
            ComboBoxStyle.DropDownList

        ' These four strings are the stored question-type values. ApplyQuestionTypeRules compares
        ' against them, PopulateEditorFromBlock selects one by equality, and "MultipleChoice" is
        ' the reset default.
        ComboBoxQuestionType.Items.AddRange(
            New Object() {
                "MultipleChoice",
                "TrueFalse",
                "WordBank",
                "Matching"
            }
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxStartQuestionNumber,
            NameOf(TextBoxStartQuestionNumber),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxQuestionCount,
            NameOf(TextBoxQuestionCount),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxOptionCount,
            NameOf(TextBoxOptionCount),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxItemsPerColumn,
            NameOf(TextBoxItemsPerColumn),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxPositionXmm,
            NameOf(TextBoxPositionXmm),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxPositionYmm,
            NameOf(TextBoxPositionYmm),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxWidthMm,
            NameOf(TextBoxWidthMm),
            rightAligned:=True
        )

        ConfigureSingleLineEditorTextBox(
            TextBoxHeightMm,
            NameOf(TextBoxHeightMm),
            rightAligned:=True
        )

        TextBoxBlockDefinitionJson.Name =
            NameOf(TextBoxBlockDefinitionJson)

        TextBoxBlockDefinitionJson.Dock =
            DockStyle.Fill

        TextBoxBlockDefinitionJson.Margin =
            New Padding(
                4,
                5,
                4,
                4
            )

        ' The JSON box is multi-line and accepts Enter and Tab so the user can lay out the text;
        ' without AcceptsTab the Tab key would move focus to the next control instead.
        TextBoxBlockDefinitionJson.Multiline =
            True

        TextBoxBlockDefinitionJson.AcceptsReturn =
            True

        TextBoxBlockDefinitionJson.AcceptsTab =
            True

        TextBoxBlockDefinitionJson.ScrollBars =
            ScrollBars.Both

        TextBoxBlockDefinitionJson.WordWrap =
            False

        TextBoxBlockDefinitionJson.BorderStyle =
            BorderStyle.FixedSingle

        TextBoxBlockDefinitionJson.Font =
            New Font(
                "Consolas",
                9.0F,
                FontStyle.Regular
            )

        ' Starts with the same "{}" that validation substitutes for empty text.
        TextBoxBlockDefinitionJson.Text =
            "{}"

    End Sub

    ''' <summary>
    ''' Configures single-line editor text boxes.
    ''' </summary>
    Private Shared Sub ConfigureSingleLineEditorTextBox(
        targetTextBox As TextBox,
        controlName As String,
        rightAligned As Boolean)

        targetTextBox.Name =
            controlName

        targetTextBox.Dock =
            DockStyle.Fill

        targetTextBox.Margin =
            New Padding(
                4,
                7,
                4,
                7
            )

        targetTextBox.BorderStyle =
            BorderStyle.FixedSingle

        ' Thirty characters bounds the numeric inputs; the title box raises its own limit
        ' afterwards.
        targetTextBox.MaxLength =
            30

        If rightAligned Then

            targetTextBox.TextAlign =
                HorizontalAlignment.Right

        Else

            targetTextBox.TextAlign =
                HorizontalAlignment.Left

        End If

    End Sub

    ''' <summary>
    ''' Adds editor controls to the layout.
    ''' </summary>
    Private Sub AddEditorControlsToLayout()

        TableLayoutPanelEditor.Controls.Add(
            LabelBlockOrderCaption,
            0,
            0
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxBlockOrder,
            1,
            0
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelBlockTitleCaption,
            2,
            0
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxBlockTitle,
            3,
            0
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelQuestionTypeCaption,
            0,
            1
        )

        TableLayoutPanelEditor.Controls.Add(
            ComboBoxQuestionType,
            1,
            1
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelStartQuestionNumberCaption,
            2,
            1
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxStartQuestionNumber,
            3,
            1
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelQuestionCountCaption,
            0,
            2
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxQuestionCount,
            1,
            2
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelOptionCountCaption,
            2,
            2
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxOptionCount,
            3,
            2
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelItemsPerColumnCaption,
            0,
            3
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxItemsPerColumn,
            1,
            3
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelPositionXCaption,
            2,
            3
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxPositionXmm,
            3,
            3
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelPositionYCaption,
            0,
            4
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxPositionYmm,
            1,
            4
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelWidthCaption,
            2,
            4
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxWidthMm,
            3,
            4
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelHeightCaption,
            0,
            5
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxHeightMm,
            1,
            5
        )

        TableLayoutPanelEditor.Controls.Add(
            LabelBlockDefinitionJsonCaption,
            0,
            6
        )

        TableLayoutPanelEditor.Controls.Add(
            TextBoxBlockDefinitionJson,
            1,
            6
        )

        ' The JSON box starts in column 1 of the last row and spans three columns, so it takes the
        ' full width to the right of its caption.
        TableLayoutPanelEditor.SetColumnSpan(
            TextBoxBlockDefinitionJson,
            3
        )

    End Sub

    ''' <summary>
    ''' Configures command buttons.
    ''' </summary>
    Private Sub ConfigureCommandButtons()

        FlowLayoutPanelCommands.Name =
            NameOf(FlowLayoutPanelCommands)

        FlowLayoutPanelCommands.Dock =
            DockStyle.Fill

        FlowLayoutPanelCommands.Margin =
            New Padding(
                0,
                0,
                0,
                10
            )

        FlowLayoutPanelCommands.Padding =
            New Padding(
                0,
                7,
                0,
                7
            )

        FlowLayoutPanelCommands.FlowDirection =
            FlowDirection.LeftToRight

        ' Keeps the buttons on one line; when the window is too narrow, AutoScroll shows a scroll
        ' bar instead of wrapping them.
        FlowLayoutPanelCommands.WrapContents =
            False

        FlowLayoutPanelCommands.AutoScroll =
            True

        ConfigureCommandButton(
            ButtonAdd,
            NameOf(ButtonAdd),
            "Add Block",
            135
        )

        ConfigureCommandButton(
            ButtonUpdate,
            NameOf(ButtonUpdate),
            "Update",
            120
        )

        ConfigureCommandButton(
            ButtonDelete,
            NameOf(ButtonDelete),
            "Delete",
            120
        )

        ConfigureCommandButton(
            ButtonClear,
            NameOf(ButtonClear),
            "Clear",
            120
        )

        ConfigureCommandButton(
            ButtonClose,
            NameOf(ButtonClose),
            "Close",
            120
        )

        ' These tinted backgrounds only show because ConfigureCommandButton turns
        ' UseVisualStyleBackColor off.
        ButtonAdd.BackColor =
            Color.Honeydew

        ButtonUpdate.BackColor =
            Color.AliceBlue

        ButtonDelete.BackColor =
            Color.MistyRose

        FlowLayoutPanelCommands.Controls.Add(
            ButtonAdd
        )

        FlowLayoutPanelCommands.Controls.Add(
            ButtonUpdate
        )

        FlowLayoutPanelCommands.Controls.Add(
            ButtonDelete
        )

        FlowLayoutPanelCommands.Controls.Add(
            ButtonClear
        )

        FlowLayoutPanelCommands.Controls.Add(
            ButtonClose
        )

        TableLayoutPanelMain.Controls.Add(
            FlowLayoutPanelCommands,
            0,
            3
        )

    End Sub

    ''' <summary>
    ''' Applies one command-button style.
    ''' </summary>
    Private Shared Sub ConfigureCommandButton(
        targetButton As Button,
        controlName As String,
        captionText As String,
        buttonWidth As Integer)

        targetButton.Name =
            controlName

        targetButton.AutoSize =
            False

        ' The 40-pixel height fits inside the 62-pixel command row after its 7-pixel top and
        ' bottom padding.
        targetButton.Size =
            New Size(
                buttonWidth,
                40
            )

        targetButton.Margin =
            New Padding(
                0,
                0,
                10,
                0
            )

        targetButton.FlatStyle =
            FlatStyle.Standard

        targetButton.Font =
        New Font(
            "Segoe UI",
            10.0F,
            FontStyle.Bold
        )

        targetButton.Text =
            captionText

        targetButton.UseVisualStyleBackColor =
            False

    End Sub

    ''' <summary>
    ''' Configures the question-block grid.
    ''' </summary>
    Private Sub ConfigureBlockGrid()

        DataGridViewBlocks.Name =
            NameOf(DataGridViewBlocks)

        DataGridViewBlocks.Dock =
            DockStyle.Fill

        DataGridViewBlocks.Margin =
            New Padding(0)

        DataGridViewBlocks.BackgroundColor =
            SystemColors.Window

        DataGridViewBlocks.BorderStyle =
            BorderStyle.Fixed3D

        ' AddBlockGridColumns defines the columns by hand; automatic generation would add a column
        ' for every public record property.
        DataGridViewBlocks.AutoGenerateColumns =
            False

        DataGridViewBlocks.AllowUserToAddRows =
            False

        DataGridViewBlocks.AllowUserToDeleteRows =
            False

        DataGridViewBlocks.AllowUserToResizeRows =
            False

        ' The grid is only for selection; every edit goes through the editor and buttons. Single
        ' full-row selection leaves LoadSelectedBlockFromGrid at most one selected row to read.
        DataGridViewBlocks.ReadOnly =
            True

        DataGridViewBlocks.MultiSelect =
            False

        DataGridViewBlocks.SelectionMode =
            DataGridViewSelectionMode.FullRowSelect

        DataGridViewBlocks.RowHeadersVisible =
            False

        DataGridViewBlocks.ColumnHeadersHeight =
            42

        DataGridViewBlocks.ColumnHeadersHeightSizeMode =
            DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        DataGridViewBlocks.RowTemplate.Height =
            32

        ' Header visual styles are turned off so that the Gainsboro header colour set below takes
        ' effect.
        DataGridViewBlocks.EnableHeadersVisualStyles =
            False

        DataGridViewBlocks.ColumnHeadersDefaultCellStyle.Font =
        New Font(
            "Segoe UI",
            9.0F,
            FontStyle.Bold
        )

        DataGridViewBlocks.ColumnHeadersDefaultCellStyle.BackColor =
            Color.Gainsboro

        DataGridViewBlocks.AlternatingRowsDefaultCellStyle.BackColor =
            Color.FromArgb(
                248,
                248,
                248
            )

        ' The columns exist before the data source is set, so binding maps them through
        ' DataPropertyName rather than generating new ones.
        AddBlockGridColumns()

        ' The record type is given before the grid binds, so the columns find their properties
        ' while the list is still empty (Mono leaves bound cells blank otherwise).
        BindingSourceBlocks.DataSource =
            GetType(ExamQuestionBlockRecord)

        DataGridViewBlocks.DataSource =
            BindingSourceBlocks

        TableLayoutPanelMain.Controls.Add(
            DataGridViewBlocks,
            0,
            4
        )

    End Sub

    ''' <summary>
    ''' Adds grid columns for question blocks.
    ''' </summary>
    Private Sub AddBlockGridColumns()

        ' Each DataPropertyName comes from NameOf on the record, so renaming a record property
        ' breaks the build instead of leaving a column blank.
        Dim questionBlockIDColumn As DataGridViewTextBoxColumn =
            CreateGridTextColumn(
                columnName:="ColumnQuestionBlockID",
                headerText:="ID",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.QuestionBlockID),
                columnWidth:=60
            )

        ' The ID column stays hidden; the editor reads the ID from the bound record, not from this
        ' cell.
        questionBlockIDColumn.Visible =
            False

        DataGridViewBlocks.Columns.Add(
            questionBlockIDColumn
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnBlockOrder",
                headerText:="Order",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.BlockOrder),
                columnWidth:=70
            )
        )

        Dim titleColumn As DataGridViewTextBoxColumn =
            CreateGridTextColumn(
                columnName:="ColumnBlockTitle",
                headerText:="Block Title",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.BlockTitle),
                columnWidth:=200
            )

        ' The title column takes the leftover width in Fill mode, but never less than 180 pixels;
        ' the other columns keep their fixed widths.
        titleColumn.AutoSizeMode =
            DataGridViewAutoSizeColumnMode.Fill

        titleColumn.MinimumWidth =
            180

        DataGridViewBlocks.Columns.Add(
            titleColumn
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnQuestionType",
                headerText:="Question Type",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.QuestionType),
                columnWidth:=145
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnStartQuestion",
                headerText:="Start",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.StartQuestionNumber),
                columnWidth:=70
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnQuestionCount",
                headerText:="Questions",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.QuestionCount),
                columnWidth:=90
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnOptionCount",
                headerText:="Options",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.OptionCount),
                columnWidth:=80
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnItemsPerColumn",
                headerText:="Per Column",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.ItemsPerColumn),
                columnWidth:=100
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnPositionX",
                headerText:="X (mm)",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.PositionXmm),
                columnWidth:=80
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnPositionY",
                headerText:="Y (mm)",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.PositionYmm),
                columnWidth:=80
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnWidth",
                headerText:="Width",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.WidthMm),
                columnWidth:=80
            )
        )

        DataGridViewBlocks.Columns.Add(
            CreateGridTextColumn(
                columnName:="ColumnHeight",
                headerText:="Height",
                dataPropertyName:=NameOf(ExamQuestionBlockRecord.HeightMm),
                columnWidth:=80
            )
        )

    End Sub

    ''' <summary>
    ''' Creates a standard grid text column.
    ''' </summary>
    Private Shared Function CreateGridTextColumn(
        columnName As String,
        headerText As String,
        dataPropertyName As String,
        columnWidth As Integer) As DataGridViewTextBoxColumn

        Dim column As New DataGridViewTextBoxColumn()

        column.Name =
            columnName

        column.HeaderText =
            headerText

        column.DataPropertyName =
            dataPropertyName

        column.Width =
            columnWidth

        column.ReadOnly =
            True

        column.SortMode =
            DataGridViewColumnSortMode.Automatic

        Return column

    End Function

    ''' <summary>
    ''' Configures the status footer.
    ''' </summary>
    Private Sub ConfigureFooter()

        TableLayoutPanelFooter.Name =
            NameOf(TableLayoutPanelFooter)

        TableLayoutPanelFooter.Dock =
            DockStyle.Fill

        TableLayoutPanelFooter.Margin =
            New Padding(
                0,
                6,
                0,
                0
            )

        ' The footer splits 40:60, with the block count on the left and the right-aligned status
        ' message on the right.
        TableLayoutPanelFooter.ColumnCount =
            2

        TableLayoutPanelFooter.RowCount =
            1

        TableLayoutPanelFooter.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                40.0F
            )
        )

        TableLayoutPanelFooter.ColumnStyles.Add(
            New ColumnStyle(
                SizeType.Percent,
                60.0F
            )
        )

        LabelBlockCount.Name =
            NameOf(LabelBlockCount)

        LabelBlockCount.Dock =
            DockStyle.Fill

        LabelBlockCount.TextAlign =
            ContentAlignment.MiddleLeft

        LabelBlockCount.Font =
        New Font(
            Font.FontFamily,
            9.5F,
            FontStyle.Bold
        )

        LabelBlockCount.Text =
            "Blocks: 0"

        LabelStatusMessage.Name =
            NameOf(LabelStatusMessage)

        LabelStatusMessage.Dock =
            DockStyle.Fill

        LabelStatusMessage.TextAlign =
            ContentAlignment.MiddleRight

        ' AutoEllipsis cuts long exception messages with an ellipsis instead of letting them wrap
        ' out of the 44-pixel footer row.
        LabelStatusMessage.AutoEllipsis =
            True

        LabelStatusMessage.Text =
            "Ready."

        TableLayoutPanelFooter.Controls.Add(
            LabelBlockCount,
            0,
            0
        )

        TableLayoutPanelFooter.Controls.Add(
            LabelStatusMessage,
            1,
            0
        )

        TableLayoutPanelMain.Controls.Add(
            TableLayoutPanelFooter,
            0,
            5
        )

    End Sub

    ''' <summary>
    ''' Connects layout, editor, and grid events.
    ''' </summary>
    Private Sub WireEvents()

        ' Each handler is attached once, from the constructor, after the layout and bindings are
        ' in place.
        AddHandler Load,
            AddressOf FormExamQuestionBlocksManager_Load

        AddHandler ComboBoxExamSheetVersion.SelectedIndexChanged,
            AddressOf ComboBoxExamSheetVersion_SelectedIndexChanged

        AddHandler ComboBoxQuestionType.SelectedIndexChanged,
            AddressOf ComboBoxQuestionType_SelectedIndexChanged

        AddHandler ButtonAdd.Click,
            AddressOf ButtonAdd_Click

        AddHandler ButtonUpdate.Click,
            AddressOf ButtonUpdate_Click

        AddHandler ButtonDelete.Click,
            AddressOf ButtonDelete_Click

        AddHandler ButtonClear.Click,
            AddressOf ButtonClear_Click

        AddHandler ButtonClose.Click,
            AddressOf ButtonClose_Click

        ' SelectionChanged covers keyboard and mouse moves between rows. CellDoubleClick also
        ' moves focus to the title box.
        AddHandler DataGridViewBlocks.SelectionChanged,
            AddressOf DataGridViewBlocks_SelectionChanged

        AddHandler DataGridViewBlocks.CellDoubleClick,
            AddressOf DataGridViewBlocks_CellDoubleClick

    End Sub

#End Region

#Region "Initial Loading"

    ''' <summary>
    ''' Loads exam-sheet versions when the window opens.
    ''' </summary>
    Private Sub FormExamQuestionBlocksManager_Load(
    sender As Object,
    e As EventArgs)

        Try

            ' Start-up order: fill the version combo, select the first version, load its blocks,
            ' then reset the editor for a new block.
            LoadExamSheetVersions()

            ' With no versions there is nothing to select or save. Every action is disabled and
            ' the method stops before it touches the combo index.
            If _allVersions.Count = 0 Then

                DisableAllActions()

                SetStatusMessage(
                    "No exam-sheet versions are available.",
                    isError:=True
                )

                Return

            End If

            ' Binding usually selects the first item already, and SelectedIndexChanged fires only
            ' on a change. The blocks are therefore loaded explicitly on the next line rather than
            ' left to the handler.
            ComboBoxExamSheetVersion.SelectedIndex =
                0

            LoadBlocksForSelectedVersion()

            ' The reset must come after loading, because it reads _currentBlocks to propose the
            ' next start question and asks the repository for the next block order.
            ResetBlockEditor()

            SetStatusMessage(
                "Ready.",
                isError:=False
            )

        Catch ex As Exception

            ' Any failure during start-up leaves the window disabled, with the message shown in
            ' the footer and in a message box; Close stays usable.
            DisableAllActions()
            SetStatusMessage(ex.Message, isError:=True)
            ShowErrorMessage(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Loads all exam-sheet versions into the version selector.
    ''' </summary>
    Private Sub LoadExamSheetVersions()

        ' Each call replaces the list with a fresh repository result.
        _allVersions =
        GetAllVersions()

        _versionSelectionItems.Clear()

        For Each version In _allVersions

            Dim versionNameText As String =
            String.Empty

            ' The name part is added only when it is not blank, so an unnamed version shows no
            ' trailing dash.
            If Not String.IsNullOrWhiteSpace(version.VersionName) Then

                versionNameText =
                $" — {version.VersionName}"

            End If

            Dim statusText As String =
            $" [{version.VersionStatus}]"

            If version.IsLocked Then

                statusText &=
                " [Locked]"

            End If

            ' Example: subject Math, exam Midterm, version 2, name A, status Draft, locked gives
            ' "Math — Midterm — Version 2 — A [Draft] [Locked]".
            Dim displayText As String =
            $"{version.SubjectName} — " &
            $"{version.ExamTitle} — " &
            $"Version {version.VersionNumber}" &
            $"{versionNameText}" &
            $"{statusText}"

            _versionSelectionItems.Add(
                New VersionSelectionItem With {
                    .VersionRecord = version,
                    .DisplayText = displayText
                }
            )

        Next

        ' The guard is raised so that the SelectedIndexChanged fired by rebinding the combo does
        ' not reload blocks or reset the editor partway through loading.
        _isLoadingEditor =
        True

        Try

            ' The same list instance is assigned on every load, so clearing the source first makes
            ' the combo rebuild its items from the refilled list.
            ComboBoxExamSheetVersion.DataSource =
            Nothing

            ComboBoxExamSheetVersion.DataSource =
            _versionSelectionItems

            ' DisplayMember is applied again after the source is replaced, so the items keep
            ' showing DisplayText.
            ComboBoxExamSheetVersion.DisplayMember =
            NameOf(VersionSelectionItem.DisplayText)

        Finally

            _isLoadingEditor =
            False

        End Try

    End Sub

#End Region

#Region "Block Grid Loading"

    ''' <summary>
    ''' Loads question blocks according to the selected exam-sheet version.
    ''' </summary>
    Private Sub LoadBlocksForSelectedVersion()

        Dim selectedVersionID As Integer =
        GetSelectedVersionID()

        ' No selection yields ID 0, and then the grid is emptied instead of querying the
        ' repository. Every caller shown follows this with ResetBlockEditor, which refreshes the
        ' version state label.
        If selectedVersionID <= 0 Then

            _currentBlocks.Clear()
            BindCurrentBlocks()

            Return

        End If

        ' The field now points at the list the repository returned; the previous list is dropped,
        ' not cleared in place.
        _currentBlocks =
        GetBlocksForVersion(
            selectedVersionID
        )

        BindCurrentBlocks()

        DisplaySelectedVersionState()

    End Sub

    ''' <summary>
    ''' Binds loaded blocks to the grid.
    ''' </summary>
    Private Sub BindCurrentBlocks()

        ' Binding and ClearSelection can raise SelectionChanged. Without this guard, the handler
        ' would load a row into the editor during the rebind.
        _isLoadingData =
        True

        Try

            ' Setting Nothing first makes the BindingSource rebind even when _currentBlocks is the
            ' same instance as before, as it is after the Clear in LoadBlocksForSelectedVersion.
            BindingSourceBlocks.DataSource =
            Nothing

            BindingSourceBlocks.DataSource =
            _currentBlocks

            ' Binding selects the first row by default. Clearing that selection keeps the grid
            ' consistent with the editor's new-block mode.
            DataGridViewBlocks.ClearSelection()

            LabelBlockCount.Text =
            $"Blocks: {_currentBlocks.Count}"

        Finally

            _isLoadingData =
            False

        End Try

    End Sub

#End Region

#Region "Version Selector Handling"

    ''' <summary>
    ''' Reloads blocks when the selected exam-sheet version changes.
    ''' </summary>
    Private Sub ComboBoxExamSheetVersion_SelectedIndexChanged(
    sender As Object,
    e As EventArgs)

        ' Ignored while LoadExamSheetVersions rebinds the combo.
        If _isLoadingEditor Then

            Return

        End If

        Try

            ' The editor is reset after the new blocks load, so its proposed block order and start
            ' question come from the newly selected version.
            LoadBlocksForSelectedVersion()
            ResetBlockEditor()

            SetStatusMessage(
                "Exam-sheet version changed.",
                isError:=False
            )

        Catch ex As Exception

            SetStatusMessage(ex.Message, isError:=True)
            ShowErrorMessage(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Displays metadata for the selected exam-sheet version.
    ''' </summary>
    Private Sub DisplaySelectedVersionState()

        Dim selectedVersion As ExamSheetVersionRecord =
        GetSelectedVersionRecord()

        If selectedVersion Is Nothing Then

            TextBoxSelectedVersionPageSize.Clear()
            LabelSelectedVersionState.Text =
                "No version selected."

            LabelSelectedVersionState.ForeColor =
                Color.Maroon

            Return

        End If

        ' The snapshot sizes go through FormatNumberForDisplay; for example, 210 and 297 show as
        ' "210 × 297 mm", and 215.9 keeps its one decimal.
        TextBoxSelectedVersionPageSize.Text =
        $"{FormatNumberForDisplay(selectedVersion.LogicalWidthMmSnapshot)} × " &
        $"{FormatNumberForDisplay(selectedVersion.LogicalHeightMmSnapshot)} mm"

        ' Lock is checked before archived status, so a version that is both shows the Locked
        ' message.
        If selectedVersion.IsLocked Then

            LabelSelectedVersionState.Text =
                "Locked — blocks are read-only."

            LabelSelectedVersionState.ForeColor =
                Color.Maroon

            Return

        End If

        If String.Equals(
        selectedVersion.VersionStatus,
        SelectionStatusArchived,
        StringComparison.Ordinal) Then

            LabelSelectedVersionState.Text =
                "Archived — blocks are read-only."

            LabelSelectedVersionState.ForeColor =
                Color.Maroon

            Return

        End If

        LabelSelectedVersionState.Text =
            "Editable version."

        LabelSelectedVersionState.ForeColor =
            Color.DarkGreen

    End Sub

    ''' <summary>
    ''' Indicates whether the selected version may accept block modifications.
    ''' </summary>
    Private Function CanModifySelectedVersion() As Boolean

        ' Runs the same tests in the same order as DisplaySelectedVersionState, so the state label
        ' and the enabled controls agree. ReadAndValidateEditor repeats this check before every
        ' write.
        Dim selectedVersion As ExamSheetVersionRecord =
        GetSelectedVersionRecord()

        If selectedVersion Is Nothing Then

            Return False

        End If

        If selectedVersion.IsLocked Then

            Return False

        End If

        If String.Equals(
        selectedVersion.VersionStatus,
        SelectionStatusArchived,
        StringComparison.Ordinal) Then

            Return False

        End If

        Return True

    End Function

#End Region

#Region "Question Type Specific Rules"

    ''' <summary>
    ''' Applies question-type-specific editor rules.
    ''' </summary>
    Private Sub ComboBoxQuestionType_SelectedIndexChanged(
    sender As Object,
    e As EventArgs)

        ' Ignored while code fills the editor; those paths call ApplyQuestionTypeRules themselves
        ' once every field is set.
        If _isLoadingEditor Then

            Return

        End If

        ApplyQuestionTypeRules()

    End Sub

    ''' <summary>
    ''' Applies type-dependent editor restrictions.
    ''' </summary>
    Private Sub ApplyQuestionTypeRules()

        ' TryCast gives Nothing when no type is selected. Nothing never equals the constant, so in
        ' that case the option box stays editable.
        Dim selectedType As String =
        TryCast(
        ComboBoxQuestionType.SelectedItem,
        String
        )

        Dim isTrueFalse As Boolean =
        String.Equals(
        selectedType,
        QuestionTypeTrueFalse,
        StringComparison.Ordinal
        )

        ' True/false blocks always have two options. The 2 is written before the box turns
        ' read-only, and validation still reads read-only boxes, so the value passes the 2-to-10
        ' range check.
        If isTrueFalse Then

            TextBoxOptionCount.Text =
                "2"

        End If

        ' Switching away from TrueFalse makes the box editable again but keeps the forced 2, which
        ' is still inside the allowed range.
        TextBoxOptionCount.ReadOnly =
            isTrueFalse

        If isTrueFalse Then

            TextBoxOptionCount.BackColor =
                Color.FromArgb(
                    248,
                    248,
                    248
                )

        Else

            TextBoxOptionCount.BackColor =
                SystemColors.Window

        End If

    End Sub

#End Region

#Region "Block Operations"

    ''' <summary>
    ''' Adds a new question block.
    ''' </summary>
    Private Sub ButtonAdd_Click(
    sender As Object,
    e As EventArgs)

        Try

            ' Validation focuses the first bad field and throws; the Catch below shows the
            ' message, and nothing is written.
            Dim values As BlockEditorValues =
            ReadAndValidateEditor()

            ' Add passes the version ID read from the combo, so the new block joins whichever
            ' version is selected when the button is clicked.
            Dim newBlockID As Integer =
            AddBlock(
                values.ExamSheetVersionID,
                values.BlockOrder,
                values.BlockTitle,
                values.QuestionType,
                values.StartQuestionNumber,
                values.QuestionCount,
                values.OptionCount,
                values.ItemsPerColumn,
                values.PositionXmm,
                values.PositionYmm,
                values.WidthMm,
                values.HeightMm,
                values.BlockDefinitionJson
            )

            ' Reloading from the repository, rather than appending locally, makes the grid show
            ' the stored record with its new ID. The reset then proposes the next free start
            ' question.
            LoadBlocksForSelectedVersion()
            ResetBlockEditor()

            SetStatusMessage(
                $"Question block added successfully. ID: {newBlockID}",
                isError:=False
            )

        Catch ex As Exception

            SetStatusMessage(ex.Message, isError:=True)
            ShowErrorMessage(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Updates the selected question block.
    ''' </summary>
    Private Sub ButtonUpdate_Click(
    sender As Object,
    e As EventArgs)

        ' Checked before validation, so in new-block mode the user gets a plain hint instead of a
        ' field error.
        If _selectedQuestionBlockID <= 0 Then

            SetStatusMessage(
                "Select a question block before updating.",
                isError:=True
            )

            Return

        End If

        Try

            Dim values As BlockEditorValues =
            ReadAndValidateEditor()

            ' Update sends the remembered block ID and no version ID, so it cannot move a block to
            ' another version. The version combo is also disabled while a block is selected.
            UpdateBlock(
                _selectedQuestionBlockID,
                values.BlockOrder,
                values.BlockTitle,
                values.QuestionType,
                values.StartQuestionNumber,
                values.QuestionCount,
                values.OptionCount,
                values.ItemsPerColumn,
                values.PositionXmm,
                values.PositionYmm,
                values.WidthMm,
                values.HeightMm,
                values.BlockDefinitionJson
            )

            LoadBlocksForSelectedVersion()
            ResetBlockEditor()

            SetStatusMessage(
                "Question block updated successfully.",
                isError:=False
            )

        Catch ex As Exception

            SetStatusMessage(ex.Message, isError:=True)
            ShowErrorMessage(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the selected question block after confirmation.
    ''' </summary>
    Private Sub ButtonDelete_Click(
    sender As Object,
    e As EventArgs)

        If _selectedQuestionBlockID <= 0 Then

            SetStatusMessage(
                "Select a question block before deleting.",
                isError:=True
            )

            Return

        End If

        ' The block is looked up in the loaded list only to build the confirmation text. A miss
        ' means the list no longer holds that ID, and nothing is deleted.
        Dim selectedBlock As ExamQuestionBlockRecord =
        FindBlockByID(
        _selectedQuestionBlockID
        )

        If selectedBlock Is Nothing Then

            SetStatusMessage(
                "The selected question block could not be found.",
                isError:=True
            )

            Return

        End If

        ' A blank title falls back to the order number; for example, order 3 with no title is
        ' described as "Block 3".
        Dim blockDescription As String =
        If(
        String.IsNullOrWhiteSpace(selectedBlock.BlockTitle),
        $"Block {selectedBlock.BlockOrder}",
        selectedBlock.BlockTitle
        )

        ' Button2 (No) is the default, so pressing Enter does not delete. Any answer other than
        ' Yes returns without changes.
        Dim confirmationResult As DialogResult =
        MessageBox.Show(
        Me,
        OMRMessageBoxText.F(
        "M006",
        "Permanently delete '{0}'?\n\nThis operation is allowed only while the exam-sheet version remains editable.",
        blockDescription
        ),
        OMRMessageBoxText.T(
        "M007",
        "Confirm Question Block Deletion"
        ),
        MessageBoxButtons.YesNo,
        MessageBoxIcon.Warning,
        MessageBoxDefaultButton.Button2
        )

        If confirmationResult <> DialogResult.Yes Then

            Return

        End If

        Try

            DeleteBlock(
                _selectedQuestionBlockID
            )

            ' After the delete, the list is reloaded and the editor reset, so the removed block's
            ' ID no longer sits in _selectedQuestionBlockID.
            LoadBlocksForSelectedVersion()
            ResetBlockEditor()

            SetStatusMessage(
                "Question block deleted successfully.",
                isError:=False
            )

        Catch ex As Exception

            SetStatusMessage(ex.Message, isError:=True)
            ShowErrorMessage(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Clears the editor for a new block entry.
    ''' </summary>
    Private Sub ButtonClear_Click(
    sender As Object,
    e As EventArgs)

        ' The reset drops the selected ID and clears the grid selection, which re-enables Add and
        ' the version combo when the version allows it.
        ResetBlockEditor()

        SetStatusMessage(
            "Editor cleared. New-block mode is active.",
            isError:=False
        )

    End Sub

    ''' <summary>
    ''' Closes the window.
    ''' </summary>
    Private Sub ButtonClose_Click(
    sender As Object,
    e As EventArgs)

        Close()

    End Sub

#End Region

#Region "Grid Selection"

    ''' <summary>
    ''' Loads the selected grid row into the editor.
    ''' </summary>
    Private Sub DataGridViewBlocks_SelectionChanged(
    sender As Object,
    e As EventArgs)

        ' Ignored during BindCurrentBlocks; ClearSelection in ResetBlockEditor still reaches this
        ' handler but finds no selected row.
        If _isLoadingData Then

            Return

        End If

        LoadSelectedBlockFromGrid()

    End Sub

    ''' <summary>
    ''' Loads the selected grid row and focuses the title field.
    ''' </summary>
    Private Sub DataGridViewBlocks_CellDoubleClick(
    sender As Object,
    e As DataGridViewCellEventArgs)

        ' Row index -1 is the column header. Double-clicking it must not load a row or move focus.
        If e.RowIndex < 0 Then

            Return

        End If

        LoadSelectedBlockFromGrid()

        ' Focus moves to the title so the user can start editing the loaded block straight away.
        TextBoxBlockTitle.Focus()

    End Sub

    ''' <summary>
    ''' Populates the editor from the selected block row.
    ''' </summary>
    Private Sub LoadSelectedBlockFromGrid()

        ' Single full-row selection means there is at most one selected row. With none, the editor
        ' keeps whatever it holds.
        If DataGridViewBlocks.SelectedRows.Count = 0 Then

            Return

        End If

        ' With a BindingSource over the list, DataBoundItem is the ExamQuestionBlockRecord from
        ' _currentBlocks itself, so no lookup by ID is needed.
        Dim selectedBlock As ExamQuestionBlockRecord =
        TryCast(
        DataGridViewBlocks.SelectedRows(0).DataBoundItem,
        ExamQuestionBlockRecord
        )

        If selectedBlock Is Nothing Then

            Return

        End If

        PopulateEditorFromBlock(selectedBlock)

    End Sub

    ''' <summary>
    ''' Populates the editor from a concrete block.
    ''' </summary>
    Private Sub PopulateEditorFromBlock(
    block As ExamQuestionBlockRecord)

        ' The guard stops the question-type change below from applying its rule before the option
        ' count has been filled in.
        _isLoadingEditor =
        True

        Try

            ' Setting the ID here means UpdateActionAvailability, called after the Finally, sees a
            ' selected block. It then disables Add and the version combo and enables Update and
            ' Delete if the version is editable.
            _selectedQuestionBlockID =
            block.QuestionBlockID

            ' Integers are written in the current culture, the same culture the Parse methods use
            ' to read them back.
            TextBoxBlockOrder.Text =
            block.BlockOrder.ToString(
                CultureInfo.CurrentCulture
            )

            TextBoxBlockTitle.Text =
            If(block.BlockTitle, String.Empty)

            ComboBoxQuestionType.SelectedItem =
            block.QuestionType

            TextBoxStartQuestionNumber.Text =
            block.StartQuestionNumber.ToString(
                CultureInfo.CurrentCulture
            )

            TextBoxQuestionCount.Text =
            block.QuestionCount.ToString(
                CultureInfo.CurrentCulture
            )

            TextBoxOptionCount.Text =
            block.OptionCount.ToString(
                CultureInfo.CurrentCulture
            )

            TextBoxItemsPerColumn.Text =
            block.ItemsPerColumn.ToString(
                CultureInfo.CurrentCulture
            )

            ' Millimetre values go through FormatNumberForDisplay. A stored value with more than
            ' three decimals is shown rounded, and an Update then saves the rounded value.
            TextBoxPositionXmm.Text =
            FormatNumberForDisplay(
                block.PositionXmm
            )

            TextBoxPositionYmm.Text =
            FormatNumberForDisplay(
                block.PositionYmm
            )

            TextBoxWidthMm.Text =
            FormatNumberForDisplay(
                block.WidthMm
            )

            TextBoxHeightMm.Text =
            FormatNumberForDisplay(
                block.HeightMm
            )

            TextBoxBlockDefinitionJson.Text =
            block.BlockDefinitionJson

        Finally

            _isLoadingEditor =
            False

        End Try

        ' The rules run after the guard is lowered, so the option box matches the loaded type; a
        ' TrueFalse block shows 2, read-only.
        ApplyQuestionTypeRules()
        UpdateActionAvailability()

        SetStatusMessage(
            $"Selected question block ID: {block.QuestionBlockID}",
            isError:=False
        )

    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Reads editor values and validates them.
    ''' </summary>
    Private Function ReadAndValidateEditor() As BlockEditorValues

        ' Checks run in this order: a version is selected, the version is editable, a type is
        ' chosen, then each field in turn. The first failure throws.
        Dim selectedVersionID As Integer =
        GetSelectedVersionID()

        If selectedVersionID <= 0 Then

            ComboBoxExamSheetVersion.Focus()

            Throw New ArgumentException(
                "An exam-sheet version must be selected."
            )

        End If

        ' Rechecked at save time because button states come from the last refresh. This keeps
        ' writes away from a locked or archived version.
        If Not CanModifySelectedVersion() Then

            Throw New InvalidOperationException(
                "The selected exam-sheet version is locked or archived."
            )

        End If

        Dim questionType As String =
        TryCast(
        ComboBoxQuestionType.SelectedItem,
        String
        )

        If String.IsNullOrWhiteSpace(questionType) Then

            ComboBoxQuestionType.Focus()

            Throw New ArgumentException(
                "Question type is required."
            )

        End If

        ' The definition is trimmed, and empty text is stored as "{}". Its content is not parsed
        ' here.
        Dim definitionJson As String =
        TextBoxBlockDefinitionJson.Text.Trim()

        If definitionJson.Length = 0 Then

            definitionJson =
                "{}"

        End If

        ' The initializer parses the fields in the order written, so the first invalid field in
        ' that order gets focus and the message. For example, a bad block order is reported even
        ' when the height is also bad.
        Return New BlockEditorValues With {
            .ExamSheetVersionID = selectedVersionID,
            .BlockOrder = ParsePositiveInteger(
                TextBoxBlockOrder,
                "Block order"
            ),
            .BlockTitle = NormalizeOptionalText(
                TextBoxBlockTitle.Text
            ),
            .QuestionType = questionType,
            .StartQuestionNumber = ParsePositiveInteger(
                TextBoxStartQuestionNumber,
                "Start question number"
            ),
            .QuestionCount = ParsePositiveInteger(
                TextBoxQuestionCount,
                "Question count"
            ),
            .OptionCount = ParseIntegerInRange(
                TextBoxOptionCount,
                "Option count",
                minimumValue:=2,
                maximumValue:=10
            ),
            .ItemsPerColumn = ParsePositiveInteger(
                TextBoxItemsPerColumn,
                "Items per column"
            ),
            .PositionXmm = ParseNonnegativeDouble(
                TextBoxPositionXmm,
                "Horizontal position"
            ),
            .PositionYmm = ParseNonnegativeDouble(
                TextBoxPositionYmm,
                "Vertical position"
            ),
            .WidthMm = ParsePositiveDouble(
                TextBoxWidthMm,
                "Block width"
            ),
            .HeightMm = ParsePositiveDouble(
                TextBoxHeightMm,
                "Block height"
            ),
            .BlockDefinitionJson = definitionJson
        }

    End Function

    ''' <summary>
    ''' Parses a positive integer.
    ''' </summary>
    Private Shared Function ParsePositiveInteger(
        sourceTextBox As TextBox,
        fieldDisplayName As String) As Integer

        Dim parsedValue As Integer

        ' NumberStyles.Integer allows surrounding spaces and a leading sign but no group
        ' separators. "12" passes; "0" and "-3" fail the lower bound; "1,000" fails to parse.
        If Not Integer.TryParse(
            sourceTextBox.Text.Trim(),
            NumberStyles.Integer,
            CultureInfo.CurrentCulture,
            parsedValue
        ) OrElse parsedValue < 1 Then

            ' Focusing the box and selecting its text lets the user retype the value as soon as
            ' the message box closes.
            sourceTextBox.Focus()
            sourceTextBox.SelectAll()

            Throw New ArgumentException(
                $"{fieldDisplayName} must be an integer greater than zero."
            )

        End If

        Return parsedValue

    End Function

    ''' <summary>
    ''' Parses an integer inside a defined range.
    ''' </summary>
    Private Shared Function ParseIntegerInRange(
        sourceTextBox As TextBox,
        fieldDisplayName As String,
        minimumValue As Integer,
        maximumValue As Integer) As Integer

        Dim parsedValue As Integer

        ' Both bounds are inclusive; for the option count, "2" and "10" pass, while "1" and "11"
        ' fail.
        If Not Integer.TryParse(
            sourceTextBox.Text.Trim(),
            NumberStyles.Integer,
            CultureInfo.CurrentCulture,
            parsedValue
        ) OrElse
           parsedValue < minimumValue OrElse
           parsedValue > maximumValue Then

            sourceTextBox.Focus()
            sourceTextBox.SelectAll()

            Throw New ArgumentException(
                $"{fieldDisplayName} must be between {minimumValue} " &
                $"and {maximumValue}."
            )

        End If

        Return parsedValue

    End Function

    ''' <summary>
    ''' Parses a non-negative double.
    ''' </summary>
    Private Shared Function ParseNonnegativeDouble(
        sourceTextBox As TextBox,
        fieldDisplayName As String) As Double

        ' Zero passes here, so a block may sit on the page's left or top edge.
        Return ParseDoubleValue(
            sourceTextBox,
            fieldDisplayName,
            allowZero:=True
        )

    End Function

    ''' <summary>
    ''' Parses a positive double.
    ''' </summary>
    Private Shared Function ParsePositiveDouble(
        sourceTextBox As TextBox,
        fieldDisplayName As String) As Double

        ' Zero fails here, so a block always has some width and height.
        Return ParseDoubleValue(
            sourceTextBox,
            fieldDisplayName,
            allowZero:=False
        )

    End Function

    ''' <summary>
    ''' Parses a floating-point value.
    ''' </summary>
    Private Shared Function ParseDoubleValue(
        sourceTextBox As TextBox,
        fieldDisplayName As String,
        allowZero As Boolean) As Double

        Dim inputText As String =
        sourceTextBox.Text.Trim()

        Dim parsedValue As Double
        Dim isValid As Boolean

        ' The current culture is tried first, so values written by FormatNumberForDisplay read
        ' back. Invariant is the fallback so a dot decimal still works where the culture uses a
        ' comma: there, "12.5" fails the first attempt (Float allows no group separators) and
        ' parses as 12.5 on the second.
        isValid =
        Double.TryParse(
            inputText,
            NumberStyles.Float,
            CultureInfo.CurrentCulture,
            parsedValue
        )

        If Not isValid Then

            isValid =
            Double.TryParse(
                inputText,
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                parsedValue
            )

        End If

        ' When both attempts fail, parsedValue is 0, which may pass the range test; the Not
        ' isValid check below still rejects it.
        Dim isOutOfRange As Boolean

        If allowZero Then
            isOutOfRange = parsedValue < 0.0R
        Else
            isOutOfRange = parsedValue <= 0.0R
        End If

        ' NaN and infinity are rejected explicitly, because Float style accepts the culture's NaN
        ' and infinity symbols.
        If Not isValid OrElse
       Double.IsNaN(parsedValue) OrElse
       Double.IsInfinity(parsedValue) OrElse
       isOutOfRange Then

            sourceTextBox.Focus()
            sourceTextBox.SelectAll()

            ' The message names the bound that applies, so position fields say "zero or greater"
            ' and size fields say "greater than zero".
            Dim rangeText As String =
            If(
                allowZero,
                "zero or greater",
                "greater than zero"
            )

            Throw New ArgumentException(
                $"{fieldDisplayName} must be a number " &
                $"{rangeText}."
            )

        End If

        Return parsedValue

    End Function

    ''' <summary>
    ''' Normalizes optional text.
    ''' </summary>
    Private Shared Function NormalizeOptionalText(
        value As String) As String

        ' Blank or whitespace-only titles become Nothing, so the block is stored without a title;
        ' "  Part A " becomes "Part A".
        If String.IsNullOrWhiteSpace(value) Then

            Return Nothing

        End If

        Return value.Trim()

    End Function

#End Region

#Region "Selected Version Helpers"

    ''' <summary>
    ''' Gets the current selected version record.
    ''' </summary>
    Private Function GetSelectedVersionRecord() As ExamSheetVersionRecord

        ' TryCast yields Nothing when the combo has no selection.
        Dim selectedItem As VersionSelectionItem =
        TryCast(
            ComboBoxExamSheetVersion.SelectedItem,
            VersionSelectionItem
        )

        If selectedItem Is Nothing Then

            Return Nothing

        End If

        Return selectedItem.VersionRecord

    End Function

    ''' <summary>
    ''' Gets the current selected exam-sheet version ID.
    ''' </summary>
    Private Function GetSelectedVersionID() As Integer

        Dim selectedVersion As ExamSheetVersionRecord =
        GetSelectedVersionRecord()

        If selectedVersion Is Nothing Then

            ' 0 is the shared "no version" value; loading, validation and reset test for it with
            ' <= 0.
            Return 0

        End If

        Return selectedVersion.ExamSheetVersionID

    End Function

    ''' <summary>
    ''' Finds a loaded block by ID.
    ''' </summary>
    Private Function FindBlockByID(
    questionBlockID As Integer) As ExamQuestionBlockRecord

        ' A linear scan of the loaded blocks. It finds only blocks of the displayed version, as
        ' last loaded.
        For Each currentBlock In _currentBlocks

            If currentBlock.QuestionBlockID =
            questionBlockID Then

                Return currentBlock

            End If

        Next

        Return Nothing

    End Function

#End Region

#Region "Editor State"

    ''' <summary>
    ''' Calculates the next starting question number based on loaded blocks.
    ''' </summary>
    Private Function CalculateNextStartQuestionNumber() As Integer

        ' Starting at 1 makes an empty version propose question 1. Long keeps start plus count
        ' from overflowing Integer during the sum.
        Dim maximumEndQuestionNumber As Long =
        1L

        For Each block In _currentBlocks

            ' This is the last question of the block; for example, start 11 with 20 questions ends
            ' at 30.
            Dim blockEndQuestionNumber As Long =
            CLng(block.StartQuestionNumber) +
            CLng(block.QuestionCount) -
            1L

            ' Keeps one past the highest end seen. With blocks (1, 10) and (11, 20), the ends 10
            ' and 30 give 31. The order of the blocks does not matter.
            If blockEndQuestionNumber >= maximumEndQuestionNumber Then

                maximumEndQuestionNumber =
                blockEndQuestionNumber + 1L

            End If

        Next

        ' A sum past Integer.MaxValue cannot be shown or saved, so it throws; the callers' Catch
        ' blocks report the message.
        If maximumEndQuestionNumber > Integer.MaxValue Then

            Throw New InvalidOperationException(
                "The next question number exceeds the supported range."
            )

        End If

        Return CInt(
        maximumEndQuestionNumber
        )

    End Function

    ''' <summary>
    ''' Resets the editor for a new question block.
    ''' </summary>
    Private Sub ResetBlockEditor()

        ' Under the guard, setting the question type below does not trigger the type rule before
        ' the option count is written.
        _isLoadingEditor =
        True

        Try

            _selectedQuestionBlockID =
            0

            Dim selectedVersionID As Integer =
            GetSelectedVersionID()

            ' With a selected version, the repository supplies the next block order; otherwise the
            ' box shows "1".
            If selectedVersionID > 0 Then

                TextBoxBlockOrder.Text =
                GetNextBlockOrder(
                    selectedVersionID
                ).ToString(
                    CultureInfo.CurrentCulture
                )

            Else

                TextBoxBlockOrder.Text =
                    "1"

            End If

            TextBoxBlockTitle.Clear()

            ' New blocks default to multiple choice with 10 questions, 4 options and 10 per
            ' column, placed at 10 mm by 20 mm and sized 80 × 100 mm.
            ComboBoxQuestionType.SelectedItem =
                "MultipleChoice"

            ' Needs _currentBlocks loaded for the current version first, which every caller shown
            ' does by calling LoadBlocksForSelectedVersion before this method.
            TextBoxStartQuestionNumber.Text =
            CalculateNextStartQuestionNumber().ToString(
                CultureInfo.CurrentCulture
            )

            TextBoxQuestionCount.Text =
                "10"

            TextBoxOptionCount.Text =
                "4"

            TextBoxItemsPerColumn.Text =
                "10"

            TextBoxPositionXmm.Text =
            FormatNumberForDisplay(
                10.0R
            )

            TextBoxPositionYmm.Text =
            FormatNumberForDisplay(
                20.0R
            )

            TextBoxWidthMm.Text =
            FormatNumberForDisplay(
                80.0R
            )

            TextBoxHeightMm.Text =
            FormatNumberForDisplay(
                100.0R
            )

            TextBoxBlockDefinitionJson.Text =
                "{}"

        Finally

            _isLoadingEditor =
            False

        End Try

        ' The grid selection is cleared after the guard is lowered. SelectionChanged may fire but
        ' finds no selected row and returns, so the values set above remain.
        DataGridViewBlocks.ClearSelection()

        ' Applied after the guard so the multiple-choice default unlocks the option box if a
        ' TrueFalse block was loaded before.
        ApplyQuestionTypeRules()
        UpdateActionAvailability()

        ' Focus is requested only when the title box is enabled, which is not the case on locked
        ' or archived versions.
        If TextBoxBlockTitle.Enabled Then

            TextBoxBlockTitle.Focus()

        End If

    End Sub

    ''' <summary>
    ''' Updates action permissions.
    ''' </summary>
    Private Sub UpdateActionAvailability()

        Dim isBlockSelected As Boolean =
            _selectedQuestionBlockID > 0

        Dim versionCanBeModified As Boolean =
            CanModifySelectedVersion()

        ' The version combo is locked while a block is selected, so the selected ID stays tied to
        ' the displayed version's list. Clear unlocks it.
        ComboBoxExamSheetVersion.Enabled =
            Not isBlockSelected AndAlso
            _versionSelectionItems.Count > 0

        ' Add is offered only in new-block mode; Update and Delete only when a block is selected.
        ' All three also need an editable version.
        ButtonAdd.Enabled =
            Not isBlockSelected AndAlso
            versionCanBeModified

        ButtonUpdate.Enabled =
            isBlockSelected AndAlso
            versionCanBeModified

        ButtonDelete.Enabled =
            isBlockSelected AndAlso
            versionCanBeModified

        ' On locked or archived versions the fields are disabled, not just made read-only, so a
        ' selected row shows its values without allowing edits.
        Dim editorCanBeEdited As Boolean =
            versionCanBeModified

        TextBoxBlockOrder.Enabled =
            editorCanBeEdited

        TextBoxBlockTitle.Enabled =
            editorCanBeEdited

        ComboBoxQuestionType.Enabled =
            editorCanBeEdited

        TextBoxStartQuestionNumber.Enabled =
            editorCanBeEdited

        TextBoxQuestionCount.Enabled =
            editorCanBeEdited

        TextBoxOptionCount.Enabled =
            editorCanBeEdited

        TextBoxItemsPerColumn.Enabled =
            editorCanBeEdited

        TextBoxPositionXmm.Enabled =
            editorCanBeEdited

        TextBoxPositionYmm.Enabled =
            editorCanBeEdited

        TextBoxWidthMm.Enabled =
            editorCanBeEdited

        TextBoxHeightMm.Enabled =
            editorCanBeEdited

        TextBoxBlockDefinitionJson.Enabled =
            editorCanBeEdited

        ' Runs the type rule again and refreshes the version state label and page size. Every
        ' reset and row load refreshes them this way.
        ApplyQuestionTypeRules()
        DisplaySelectedVersionState()

    End Sub

    ''' <summary>
    ''' Disables all working controls.
    ''' </summary>
    Private Sub DisableAllActions()

        ' Only the buttons, the version combo and the editor panel are disabled. Disabling
        ' PanelEditorHost also disables every input inside it, and Close stays usable.
        ButtonAdd.Enabled =
            False

        ButtonUpdate.Enabled =
            False

        ButtonDelete.Enabled =
            False

        ComboBoxExamSheetVersion.Enabled =
            False

        PanelEditorHost.Enabled =
            False

    End Sub

    ''' <summary>
    ''' Formats a double value for user-facing display and editing.
    ''' </summary>
    Private Shared Function FormatNumberForDisplay(
        value As Double) As String

        ' "0.###" drops trailing zeros and rounds to three decimals in the current culture: 10
        ' shows as "10", 12.5 as "12.5" and 12.34567 as "12.346".
        Return value.ToString(
            "0.###",
            CultureInfo.CurrentCulture
        )

    End Function

    ''' <summary>
    ''' Displays a status message.
    ''' </summary>
    Private Sub SetStatusMessage(
    messageText As String,
    Optional isError As Boolean = False)

        ' Errors show in maroon and all other messages in dark green; the label's AutoEllipsis
        ' cuts long text.
        LabelStatusMessage.Text =
            messageText

        If isError Then

            LabelStatusMessage.ForeColor =
                Color.Maroon

        Else

            LabelStatusMessage.ForeColor =
                Color.DarkGreen

        End If

    End Sub

    ''' <summary>
    ''' Displays an error message box.
    ''' </summary>
    Private Sub ShowErrorMessage(
    caughtException As Exception)

        ' Only the exception message is shown, without its type or stack, so repository and
        ' validation errors appear as their message text.
        MessageBox.Show(
        Me,
        caughtException.Message,
        OMRMessageBoxText.T(
            "M008",
            "Exam Question Block Management"
        ),
        MessageBoxButtons.OK,
        MessageBoxIcon.Error
        )

    End Sub

#End Region

End Class
