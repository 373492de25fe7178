Imports Microsoft.Web.WebView2.Core
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading.Tasks

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Const TextToolboxOuterMargin As Integer = 8
    Private Const TextToolboxIconSize As Integer = 14
    Private Const TextToolboxDockThreshold As Integer = 40
    ''' <summary>
    ''' Starting opacity, in percent, for the page grid. ViewportPageGridOpacityPercentValue is
    ''' initialized from it while the grid itself starts hidden, so the value only takes effect once
    ''' the grid is shown.
    ''' </summary>
    Private Const DefaultViewportGridOpacityPercent As Integer = 35
    ''' <summary>
    ''' Interval given to InitialViewportFitTimer when the constructor creates it. The constructor
    ''' never starts that timer, so the 250 ms wait only counts from whenever other code starts it.
    ''' At that point one Tick arrives about a quarter of a second later, and then one more every
    ''' 250 ms until it is stopped.
    ''' </summary>
    Private Const InitialViewportFitDelayMilliseconds As Integer = 250
    ''' <summary>
    ''' Matches the 30 px absolute width of the viewport table's first column, which holds the
    ''' vertical ruler. That column style is written with the literal 30, so keep the two numbers
    ''' equal when changing either one.
    ''' </summary>
    Private Const VerticalRulerThickness As Integer = 30
    Private Const QuestionPaperStartupDisplayScale As Double = 1.0R
    Private Const CustomNumberingSettingsFolderName As String = "OMRSheetDesigner"
    Private Const CustomNumberingSettingsFileName As String = "QuestionPaperCustomNumbering.txt"
    ' Icon art that is not shipped: an empty file name or Base64 value loads no image, so the
    ' buttons keep their fallback captions.
    Private Const TextDirectionRtlIconFileName As String = ""
    Private Const TextDirectionAutoIconFileName As String = ""
    Private Const TextDirectionLtrIconFileName As String = ""
    Private Const TextAlignLeftIconFileName As String = ""
    Private Const TextAlignCenterIconFileName As String = ""
    Private Const TextAlignRightIconFileName As String = ""
    Private Const TextAlignJustifyIconFileName As String = ""
    Private Const TextNumberingIconFileName As String = ""
    Private Const TextPropertiesIconFileName As String = ""
    Private Const PageBackgroundIconFileName As String = ""
    Private Const PageBorderIconFileName As String = ""
    Private Const TextFrameIconFileName As String = ""
    Private Const TextObjectIconFileName As String = ""
    Private Const PictureObjectIconFileName As String = ""
    Private Const GeometryDrawingIconFileName As String = ""
    Private Const LineIconFileName As String = ""
    Private Const ObjectSnapActiveIconFileName As String = ""
    Private Const ObjectSnapNeutralIconFileName As String = ""
    Private Const TextPropertiesIconBase64 As String = ""
    Private Const TextObjectIconBase64 As String = ""
    Private Const PictureObjectIconBase64 As String = ""
    Private Const GeometryDrawingIconBase64 As String = ""
    Private Const PageBackgroundIconBase64 As String = ""
    Private Const ObjectSnapActiveIconBase64 As String = ""
    Private Const AnswerWatermarkIconBase64 As String = ""
    ''' <summary>
    ''' The ReadOnly control fields in this block can be assigned only in the constructor, which
    ''' creates each of them. Other members can change their properties, items and handlers, but
    ''' cannot replace the instances.
    ''' </summary>
    Private ReadOnly LabelPagesTitle As Label
    Private ReadOnly PanelPageCommands As FlowLayoutPanel
    Private ReadOnly ButtonAddPage As Button
    Private ReadOnly ButtonDeletePage As Button
    Private ReadOnly ButtonPreviousPage As Button
    Private ReadOnly ButtonNextPage As Button
    Private ReadOnly PanelQuestionBank As Panel
    Private ReadOnly LabelQuestionBankTitle As Label
    Private ReadOnly ComboBoxQuestionBankType As ComboBox
    Private ReadOnly TextBoxQuestionBankSearch As TextBox
    Private ReadOnly ComboBoxQuestionBankFontSize As ComboBox
    Private ReadOnly LabelQuestionBankStatus As Label
    Private ReadOnly FlowQuestionBankQuestions As FlowLayoutPanel
    ''' <summary>
    ''' A one-column, three-row table that fills PanelPages and stacks the pages title, the page
    ''' list and the page command buttons.
    ''' </summary>
    Private ReadOnly QuestionPaperSidebarLayout As TableLayoutPanel
    Private ReadOnly LabelPageStatus As Label
    ''' <summary>
    ''' A two-by-two grid. The rulers sit along its top row and left column, and the workspace fills
    ''' the remaining cell.
    ''' </summary>
    Private ReadOnly TableViewportLayout As TableLayoutPanel
    Private ReadOnly RulerCorner As Panel
    ''' <summary>
    ''' Both rulers share one control type. The orientation passed to its constructor decides
    ''' whether an instance is the top or the side ruler.
    ''' </summary>
    Private ReadOnly HorizontalRuler As QuestionPaperRulerControl
    Private ReadOnly VerticalRuler As QuestionPaperRulerControl
    ''' <summary>
    ''' The drag handle of the floating toolbox. Its MouseDown, MouseMove, MouseUp and
    ''' MouseCaptureChanged handlers are attached in the constructor.
    ''' </summary>
    Private ReadOnly FloatingTextToolboxGrip As QuestionPaperToolboxGripControl
    ''' <summary>
    ''' A borderless top-level form that carries the text frame strip. It lives outside the control
    ''' tree of this UserControl.
    ''' </summary>
    Private ReadOnly TextFrameInspectorHost As Form
    Private ReadOnly TextFrameInspector As ToolStrip
    Private ReadOnly TextFrameInspectorFillButton As ToolStripButton
    Private ReadOnly TextFrameInspectorNoFillButton As ToolStripButton
    Private ReadOnly TextFrameInspectorBorderButton As ToolStripButton
    ''' <summary>
    ''' The frame border width editor, in millimetres. It reaches the strip only through
    ''' TextFrameInspectorThicknessHost, because a ToolStrip holds ToolStripItems and not plain
    ''' controls.
    ''' </summary>
    Private ReadOnly TextFrameInspectorThicknessControl As NumericUpDown
    Private ReadOnly TextFrameInspectorThicknessHost As ToolStripControlHost
    Private ReadOnly TextFrameInspectorBorderStyle As ToolStripComboBox
    Private ReadOnly TextFrameInspectorCornerStyle As ToolStripComboBox
    Private ReadOnly TextFrameInspectorCornerSizeControl As NumericUpDown
    Private ReadOnly TextFrameInspectorCornerSizeHost As ToolStripControlHost
    Private ReadOnly TextFrameInspectorPaddingControl As NumericUpDown
    Private ReadOnly TextFrameInspectorPaddingHost As ToolStripControlHost
    Private ReadOnly TextFrameInspectorFrontButton As ToolStripButton
    Private ReadOnly TextFrameInspectorBackButton As ToolStripButton
    ''' <summary>
    ''' Wraps LineInspectorWidthControl so that the numeric editor can be an item of the line
    ''' inspector strip. The gap and opacity hosts below do the same for their editors.
    ''' </summary>
    Private ReadOnly LineInspectorWidthHost As ToolStripControlHost
    Private ReadOnly LineInspectorGapHost As ToolStripControlHost
    Private ReadOnly LineInspectorOpacityHost As ToolStripControlHost
    Private ReadOnly LineInspectorFrontButton As ToolStripButton
    Private ReadOnly LineInspectorBackButton As ToolStripButton
    ''' <summary>
    ''' Its click runs the page's select-all script and then puts keyboard focus back into the
    ''' editor.
    ''' </summary>
    Private ReadOnly TextFormatInspectorSelectAllMenuItem As ToolStripMenuItem
    Private ReadOnly TextFormatInspectorClearAllMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Not ReadOnly, unlike the controls around it. It is created once in the constructor and
    ''' passed to Application.AddMessageFilter there, together with a reference to this control.
    ''' </summary>
    Private LineSnapAltMessageFilter As QuestionPaperLineSnapAltMessageFilter
    ''' <summary>
    ''' One menu shared by all three paragraph direction buttons. Its three items set the document's
    ''' default direction.
    ''' </summary>
    Private ReadOnly DocumentDirectionContextMenu As ContextMenuStrip
    ''' <summary>
    ''' Holds eight numbering style items and a Customize item. The style items share one click
    ''' handler, and Customize has its own.
    ''' </summary>
    Private ReadOnly NumberingContextMenu As ContextMenuStrip
    Private ReadOnly NumberingDecimalMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingUpperLatinMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingLowerLatinMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingUpperRomanMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingLowerRomanMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingBulletMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingDiamondMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingSquareMenuItem As ToolStripMenuItem
    Private ReadOnly NumberingCustomizeMenuItem As ToolStripMenuItem
    Private ReadOnly ToolboxNumberingButton As Button
    Private ReadOnly ToolboxTextPropertiesButton As Button
    Private ReadOnly ToolboxAnswerWatermarkButton As Button
    Private ReadOnly ToolboxPictureObjectButton As Button
    Private ReadOnly ToolboxGeometryDrawingButton As Button
    ''' <summary>
    ''' A custom toggle button, not a plain Button. Its click flips LineSnapEnabledValue, updates
    ''' the button's look, and then syncs the snap state to the page.
    ''' </summary>
    Private ReadOnly ToolboxObjectSnapButton As OMRObjectSnapToggleButton
    ''' <summary>
    ''' A thin divider panel between the direction buttons and the alignment buttons.
    ''' FloatingTextToolboxPageSeparator divides the paragraph buttons from the page and object
    ''' buttons.
    ''' </summary>
    Private ReadOnly FloatingTextToolboxSeparator As Panel
    Private ReadOnly FloatingTextToolboxPageSeparator As Panel
    ''' <summary>
    ''' A WinForms timer, so its Tick runs on the UI thread. It is created stopped with the 250 ms
    ''' delay, and its Tick handler is attached in the constructor.
    ''' </summary>
    Private ReadOnly InitialViewportFitTimer As System.Windows.Forms.Timer
    Private LastCommittedQuestionPaperHistorySnapshot As QuestionPaperHistorySnapshot
    Private QuestionBankPanelLoading As Boolean
    Private ToolboxDragGrabOffset As Point
    Private ToolboxDragStartOrientation As QuestionPaperToolboxOrientation

#Region "Document"
    ''' <summary>
    ''' Builds the whole designer in code: page sidebar, question bank, rulers, WebView2 workspace,
    ''' floating toolbox, the three inspector windows and the context menus. It then fills the page
    ''' list and starts WebView2 initialization.
    ''' </summary>
    Public Sub New()
        ' In Visual Basic, instance field initializers run right after MyBase.New and before the
        ' rest of this body. Fields declared below the constructor, such as ToolboxDockStateValue,
        ' ViewportZoomPercentValue and the undo and redo lists, therefore already hold their
        ' starting values when the code here reads them.
        MyBase.New()

        ' Double buffering applies only to this control's own painting. Child controls paint
        ' themselves.
        DoubleBuffered = True
        ' DockStyle.Fill makes the designer fill whatever container it is added to. Zero padding
        ' lets its docked children reach all four edges.
        BackColor = SystemColors.Control
        Dock = DockStyle.Fill
        Margin = New Padding(0)
        Padding = New Padding(0)
        ' The model exists before any control is built, because toolbox state below is initialized
        ' from its defaults. Page index 0 is the first page.
        DocumentModelValue = New QuestionPaperDocumentModel
        CurrentPageIndexValue = 0

        ' Left-docked sidebar, 170 px wide. Its single child, the sidebar table, is added further
        ' down. A padding of 1 px leaves a thin white edge around that table.
        PanelPages = New Panel With {
            .Name = "PanelQuestionPaperPages",
            .Dock = DockStyle.Left,
            .Width = 170,
            .BackColor = Color.White,
            .Padding = New Padding(1)
        }
        ' The handler is attached before PanelPages is added to this control near the end of the
        ' constructor. That Controls.Add sets the panel's Parent, so PanelPages_ParentChanged
        ' already runs once during construction.
        AddHandler PanelPages.ParentChanged, AddressOf PanelPages_ParentChanged

        ' Dock Fill inside the sidebar table's 26 px first row. The row size, not Height, decides
        ' how tall the label is. The caption comes from OMRLanguageBridge.T, which is given a key
        ' and an English text.
        LabelPagesTitle = New Label With {
            .Name = "LabelQuestionPaperPagesTitle",
            .Dock = DockStyle.Fill,
            .Height = 26,
            .Text = OMRLanguageBridge.T("QuestionPaper.LabelQuestionPaperPagesTitle", "Question Pages"),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(238, 238, 238),
            .BackColor = Color.FromArgb(64, 64, 64),
            .Padding = New Padding(4, 0, 8, 0),
            .RightToLeft = Windows.Forms.RightToLeft.Yes
        }

        ' The page command buttons flow left to right in the order they are added (add, delete,
        ' previous, next), even though the neighboring sidebar controls are right-to-left.
        PanelPageCommands = New FlowLayoutPanel With {
            .Name = "FlowQuestionPaperPageCommands",
            .Dock = DockStyle.Fill,
            .Height = 24,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(2, 2, 0, 2),
            .Margin = New Padding(0),
            .BackColor = Color.White,
            .RightToLeft = Windows.Forms.RightToLeft.No
        }
        ' Each page button is built by CreatePageCommandButton from a control name and an English
        ' label. The next line then gives all four buttons their icons in one call.
        ButtonAddPage = CreatePageCommandButton("ButtonQuestionPaperAddPage", "Add page")
        ButtonDeletePage = CreatePageCommandButton("ButtonQuestionPaperDeletePage", "Delete page")
        ButtonPreviousPage = CreatePageCommandButton("ButtonQuestionPaperPreviousPage", "Previous page")
        ButtonNextPage = CreatePageCommandButton("ButtonQuestionPaperNextPage", "Next page")
        ' The buttons are passed in add, delete, previous, next order. Keep that order if the call
        ' changes.
        PageNavigationIcons.ApplyPageIcons(ButtonAddPage, ButtonDeletePage, ButtonPreviousPage, ButtonNextPage)
        PanelPageCommands.Controls.Add(ButtonAddPage)
        PanelPageCommands.Controls.Add(ButtonDeletePage)
        PanelPageCommands.Controls.Add(ButtonPreviousPage)
        PanelPageCommands.Controls.Add(ButtonNextPage)

        ' OwnerDrawFixed means the list draws no item text itself, so the DrawItem handler
        ' attached below has to paint every row, each 24 px high. With IntegralHeight False, the
        ' docked list fills its cell exactly and does not snap to whole rows.
        ListBoxPages = New ListBox With {
            .Name = "ListBoxQuestionPaperPages",
            .Dock = DockStyle.Fill,
            .IntegralHeight = False,
            .Font = New Font("Segoe UI", 9.0!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(38, 47, 58),
            .BackColor = Color.White,
            .RightToLeft = Windows.Forms.RightToLeft.Yes,
            .DrawMode = DrawMode.OwnerDrawFixed,
            .ItemHeight = 24,
            .BorderStyle = BorderStyle.None
        }

        ' Padding of 4 px keeps the docked title, search row, status label and question list inset
        ' from the panel border.
        PanelQuestionBank = New Panel With {
            .Name = "PanelQuestionPaperQuestionBank",
            .Dock = DockStyle.Fill,
            .Height = 300,
            .BackColor = Color.FromArgb(245, 245, 245),
            .Padding = New Padding(4),
            .RightToLeft = Windows.Forms.RightToLeft.Yes
        }

        ' A dark title strip at the top of the question bank, styled like the pages title.
        LabelQuestionBankTitle = New Label With {
            .Name = "LabelQuestionPaperQuestionBankTitle",
            .Dock = DockStyle.Top,
            .Height = 25,
            .Text = OMRLanguageBridge.T("QuestionPaper.LabelQuestionPaperQuestionBankTitle", "Question Bank"),
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(238, 238, 238),
            .BackColor = Color.FromArgb(64, 64, 64),
            .Padding = New Padding(4, 0, 8, 0)
        }
        ' DropDownList lets the user pick only listed types, not type free text. The items come
        ' from LoadQuestionBankTypes near the end of the constructor. That call runs after the
        ' SelectedIndexChanged handler is attached, so any selection it makes reaches the handler.
        ComboBoxQuestionBankType = New ComboBox With {
            .Name = "ComboBoxQuestionPaperQuestionBankType",
            .Dock = DockStyle.Top,
            .Height = 27,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FormattingEnabled = True,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Regular),
            .RightToLeft = Windows.Forms.RightToLeft.Yes,
            .Margin = New Padding(0, 3, 0, 0)
        }

        ' TextChanged is wired near the end of the constructor. Every edit to the search text
        ' reaches TextBoxQuestionBankSearch_TextChanged, one keystroke at a time.
        TextBoxQuestionBankSearch = New TextBox With {
            .Name = "TextBoxQuestionPaperQuestionBankSearch",
            .Dock = DockStyle.Top,
            .Height = 26,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Regular),
            .RightToLeft = Windows.Forms.RightToLeft.Yes,
            .Margin = New Padding(0, 3, 0, 0)
        }

        ' A row panel that holds the search box and the size combo. It stays left-to-right, so the
        ' size combo docks at the physical right edge even in the right-to-left question bank.
        PanelQuestionBankSearchAndFontSize = New Panel With {
            .Name = "PanelQuestionBankSearchAndFontSize",
            .Dock = DockStyle.Top,
            .Height = 28,
            .RightToLeft = Windows.Forms.RightToLeft.No
        }
        ' Fixed at 75 px and docked Right. The search box gets the row width minus these 75 px.
        ComboBoxQuestionBankFontSize = New ComboBox With {
            .Name = "ComboBoxQuestionPaperBankFontSize",
            .Dock = DockStyle.Right,
            .Width = 75,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 8.0!),
            .RightToLeft = Windows.Forms.RightToLeft.No
        }
        ' Ten entries. Index 0 is "Default" and indexes 1 to 9 are the point sizes 8, 9, 10, 11,
        ' 12, 14, 16, 18 and 20, written as text with a " pt" suffix. A handler that reads the
        ' size has to take the digits out of this text.
        ComboBoxQuestionBankFontSize.Items.AddRange(New Object() {
                "Default",
                "8 pt",
                "9 pt",
                "10 pt",
                "11 pt",
                "12 pt",
                "14 pt",
                "16 pt",
                "18 pt",
                "20 pt"
            })
        ' Index 0 is "Default". It is set before the SelectedIndexChanged handler is attached
        ' below, so construction does not run that handler.
        ComboBoxQuestionBankFontSize.SelectedIndex = 0
        ' This overrides the Top dock from the initializer, because the text box now lives inside
        ' the search-and-size row, not directly in the question bank panel.
        TextBoxQuestionBankSearch.Dock = DockStyle.Fill
        ' The Fill text box goes in before the right-docked size combo, so the combo docks first
        ' at the right edge and the text box takes the remaining width.
        PanelQuestionBankSearchAndFontSize.Controls.Add(TextBoxQuestionBankSearch)
        PanelQuestionBankSearchAndFontSize.Controls.Add(ComboBoxQuestionBankFontSize)
        ' Screen readers announce this name for the combo, because it has no visible label.
        ComboBoxQuestionBankFontSize.AccessibleName = "New question font size"
        AddHandler ComboBoxQuestionBankFontSize.SelectedIndexChanged, AddressOf ComboBoxQuestionBankFontSize_SelectedIndexChanged

        ' AutoEllipsis cuts text that is too long and adds "..." instead of wrapping it. Status
        ' lines longer than the panel width are shown shortened.
        LabelQuestionBankStatus = New Label With {
            .Name = "LabelQuestionPaperQuestionBankStatus",
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI", 7.5!, FontStyle.Regular),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .Padding = New Padding(2, 0, 2, 0),
            .AutoEllipsis = True
        }

        ' TopDown flow without wrapping keeps the questions in a single column. AutoScroll adds a
        ' vertical scrollbar once they are taller than the space between the search row and the
        ' status label.
        FlowQuestionBankQuestions = New FlowLayoutPanel With {
            .Name = "FlowQuestionPaperQuestionBankQuestions",
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = False,
            .FlowDirection = FlowDirection.TopDown,
            .Padding = New Padding(0, 4, 0, 4),
            .Margin = New Padding(0),
            .BackColor = Color.White,
            .RightToLeft = Windows.Forms.RightToLeft.Yes
        }

        ' Added in reverse of the visual order, because the last-added control docks first. The
        ' title lands at the very top, then the type combo, then the search row; the status label
        ' sits at the bottom and the question list fills the middle. The Fill control has to stay
        ' first or it claims space before the edge-docked controls.
        PanelQuestionBank.Controls.Add(FlowQuestionBankQuestions)
        PanelQuestionBank.Controls.Add(LabelQuestionBankStatus)
        PanelQuestionBank.Controls.Add(PanelQuestionBankSearchAndFontSize)
        PanelQuestionBank.Controls.Add(ComboBoxQuestionBankType)
        PanelQuestionBank.Controls.Add(LabelQuestionBankTitle)
        InitializeSmartFieldsForQuestionPaper()

        ' Three rows in a single column. The row styles below give rows 0 and 2 fixed heights and
        ' row 1 the rest.
        QuestionPaperSidebarLayout = New TableLayoutPanel With {
            .Name = "TableQuestionPaperSidebarLayout",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.White
        }
        ' The sidebar table has a fixed 26 px title row and a fixed 24 px command row. The page
        ' list in the only percent row takes the height that remains.
        QuestionPaperSidebarLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        QuestionPaperSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        ' With one percent row, the 38 has nothing to share with, so the row takes all leftover
        ' height whatever its number is. For a 600 px tall table, the list gets 600 - 26 - 24 =
        ' 550 px.
        QuestionPaperSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 38.0!))
        QuestionPaperSidebarLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0!))
        ' Controls.Add with (control, column, row) places each child in a given cell: title in row
        ' 0, page list in row 1, commands in row 2.
        QuestionPaperSidebarLayout.Controls.Add(LabelPagesTitle, 0, 0)
        QuestionPaperSidebarLayout.Controls.Add(ListBoxPages, 0, 1)
        QuestionPaperSidebarLayout.Controls.Add(PanelPageCommands, 0, 2)
        ' Puts the assembled table into the left sidebar. The sidebar itself joins this control
        ' near the end of the constructor.
        PanelPages.Controls.Add(QuestionPaperSidebarLayout)

        ' The page status line spans the bottom edge under the viewport. The docking order at the
        ' end of the constructor leaves the left sidebar beside it, at full height.
        LabelPageStatus = New Label With {
            .Name = "LabelQuestionPaperPageStatus",
            .Dock = DockStyle.Bottom,
            .Height = 28,
            .BackColor = SystemColors.Control,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.5!, FontStyle.Regular)
        }

        TableViewportLayout = New TableLayoutPanel With {
            .Name = "TableQuestionPaperViewport",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .ColumnCount = 2,
            .RowCount = 2,
            .BackColor = SystemColors.Control
        }
        ' Column 0 (30 px) holds the vertical ruler and row 0 (24 px) the horizontal ruler, with
        ' the corner panel where they meet. For a 1000 by 700 px table, the workspace gets 970 by
        ' 676 px.
        TableViewportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30.0!))
        TableViewportLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        TableViewportLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0!))
        TableViewportLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        ' Fills the top-left cell where the two rulers meet, so the 30 by 24 px corner has its own
        ' solid colour.
        RulerCorner = New Panel With {
            .Name = "PanelQuestionPaperRulerCorner",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = Color.FromArgb(255, 241, 245)
        }
        ' Both rulers fill their cells. The table rows and columns set their thickness: 24 px for
        ' the horizontal ruler and 30 px for the vertical one.
        HorizontalRuler = New QuestionPaperRulerControl(QuestionPaperRulerOrientation.Horizontal) With {
            .Name = "QuestionPaperHorizontalRuler",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0)
        }
        VerticalRuler = New QuestionPaperRulerControl(QuestionPaperRulerOrientation.Vertical) With {
            .Name = "QuestionPaperVerticalRuler",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0)
        }
        ' The workspace hosts the WebView document and the floating toolbox as siblings. Its back
        ' colour matches the WebView default background, so no seam shows around the page.
        PanelWorkspace = New Panel With {
            .Name = "PanelQuestionPaperWorkspace",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .BackColor = WorkspaceBackColor,
            .Padding = New Padding(0)
        }
        ' AllowExternalDrop lets drags from outside the WebView, such as question bank items,
        ' reach it. The drag handlers attached below decide what a drop does.
        WebViewDocument = New Microsoft.Web.WebView2.WinForms.WebView2 With {
            .Name = "WebView2QuestionPaperDocument",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .DefaultBackgroundColor = WorkspaceBackColor,
            .AllowExternalDrop = True,
            .TabStop = True
        }
        ' Attached before StartWebViewInitialization runs at the end of the constructor, so the
        ' first navigation raises NavigationCompleted on this handler.
        AddHandler WebViewDocument.NavigationCompleted, AddressOf WebViewDocument_NavigationCompleted
        ' DragEnter and DragOver let the handlers accept or refuse a drag while it moves. DragDrop
        ' receives the dropped data.
        AddHandler WebViewDocument.DragEnter, AddressOf WebViewDocument_DragEnter
        AddHandler WebViewDocument.DragOver, AddressOf WebViewDocument_DragOver
        AddHandler WebViewDocument.DragDrop, AddressOf WebViewDocument_DragDrop
        PanelWorkspace.Controls.Add(WebViewDocument)
        ' A Panel MouseDown fires only for presses on the panel's own surface. Presses that land
        ' on the WebView or on the toolbox go to those children instead.
        AddHandler PanelWorkspace.MouseDown, AddressOf PanelWorkspace_DismissTextFormatInspector
        ' The toolbox is a child panel of the workspace with no Dock. Its position and size are
        ' set by ApplyFloatingTextToolboxLayout and ApplyFloatingTextToolboxDockLayout, which are
        ' called after all its buttons exist.
        FloatingTextToolbox = New Panel With {
            .Name = "PanelQuestionPaperFloatingTextToolbox",
            .BackColor = Color.FromArgb(55, 58, 63),
            .Margin = New Padding(0),
            .Padding = New Padding(3),
            .TabStop = False
        }
        ' The SizeAll cursor marks the grip as the handle for dragging the toolbox.
        FloatingTextToolboxGrip = New QuestionPaperToolboxGripControl With {
            .Name = "QuestionPaperTextToolboxGrip",
            .BackColor = Color.FromArgb(64, 67, 72),
            .Cursor = Cursors.SizeAll,
            .TabStop = False
        }
        ' One ToolTip instance serves the grip, the direction buttons and the snap button. Each
        ' SetToolTip call registers another control on it.
        FloatingTextToolTip = New ToolTip
        ' This is a separate borderless top-level form, not a child of the workspace, so disposing
        ' this control does not dispose it through Controls. With StartPosition Manual, the
        ' Location set in code is used when the form is shown, instead of Windows default
        ' placement.
        TextFrameInspectorHost = New Form With {
            .Name = "FormQuestionPaperTextFrameInspectorHost",
            .FormBorderStyle = FormBorderStyle.None,
            .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual,
            .BackColor = Color.FromArgb(55, 58, 63),
            .AutoSize = False,
            .TopMost = False,
            .Opacity = 1.0R,
            .Visible = False
        }
        ' With CanOverflow False, items that do not fit the strip width are simply not shown. They
        ' never move into an overflow drop-down, so the host form has to be wide enough for all
        ' thirteen items.
        TextFrameInspector = New ToolStrip With {
            .Name = "ToolStripQuestionPaperTextFrameInspector",
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .Visible = True,
            .GripStyle = ToolStripGripStyle.Hidden,
            .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow,
            .CanOverflow = False,
            .BackColor = Color.FromArgb(55, 58, 63),
            .ForeColor = Color.White,
            .RenderMode = ToolStripRenderMode.System,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .Padding = New Padding(1, 0, 1, 0),
            .Margin = New Padding(0),
            .TabStop = False
        }
        ' The glyph's ForeColor acts as a color swatch. White here matches the starting
        ' TextFrameInspectorFillColorValue. The border swatch (85, 85, 85) and the black line and
        ' text swatches likewise match their field defaults, so keep each pair in step.
        TextFrameInspectorFillButton = New ToolStripButton("■") With {
            .Name = "ButtonQuestionPaperTextFrameFill",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ForeColor = Color.White,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextFrameFill", "Fill color")
        }
        ' CheckOnClick False means a click does not toggle the button's Checked state by itself.
        ' Any checked look comes from code. TextFrameInspectorNoFillValue starts True.
        TextFrameInspectorNoFillButton = New ToolStripButton("Ø") With {
            .Name = "ButtonQuestionPaperTextFrameNoFill",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .CheckOnClick = False,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextFrameNoFill", "No Fill / restore fill")
        }
        TextFrameInspectorBorderButton = New ToolStripButton("■") With {
            .Name = "ButtonQuestionPaperTextFrameBorderColor",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ForeColor = Color.FromArgb(85, 85, 85),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextFrameBorderColor", "Border color")
        }
        ' Inside a With initializer the properties are assigned in written order, so Minimum and
        ' Maximum are in place before Value. A Value outside the current range throws
        ' ArgumentOutOfRangeException, so put any new range properties before Value. Typed entries
        ' are clamped to 0.1 to 5.0 mm.
        TextFrameInspectorThicknessControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperTextFrameWidth",
            .DecimalPlaces = 1,
            .Minimum = 0.1D,
            .Maximum = 5.0D,
            .Increment = 0.1D,
            .Value = 0.4D,
            .Width = 31,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        ' ToolStripControlHost is what lets a NumericUpDown sit in a ToolStrip. The host is 34 px
        ' wide around the 31 px control.
        TextFrameInspectorThicknessHost = New ToolStripControlHost(TextFrameInspectorThicknessControl) With {
            .Name = "HostQuestionPaperTextFrameWidth",
            .AutoSize = False,
            .Width = 34,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperTextFrameWidth", "Border width (mm)")
        }
        ' Five border styles at indexes 0 to 4, with "Single" selected before the handler is
        ' attached. The combo is 43 px wide, but its drop-down list opens 90 px wide, so the names
        ' stay readable.
        TextFrameInspectorBorderStyle = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperTextFrameBorderStyle",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 43,
            .DropDownWidth = 90,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperTextFrameBorderStyle", "Border style")
        }
        TextFrameInspectorBorderStyle.Items.AddRange(New Object() {
                "Single",
                "Double",
                "Triple",
                "Dashed",
                "Dotted"
            })
        TextFrameInspectorBorderStyle.SelectedIndex = 0
        ' Three corner styles, with "Square" selected at index 0. The corner size editor below
        ' sets how large rounded or chamfered corners are.
        TextFrameInspectorCornerStyle = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperTextFrameCornerStyle",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 43,
            .DropDownWidth = 105,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperTextFrameCornerStyle", "Corner style")
        }
        TextFrameInspectorCornerStyle.Items.AddRange(New Object() {
                "Square",
                "Rounded",
                "Chamfered"
            })
        TextFrameInspectorCornerStyle.SelectedIndex = 0
        ' Corner size runs from 0 to 20 mm in 0.5 steps and starts at 3. Zero is allowed, unlike
        ' border width.
        TextFrameInspectorCornerSizeControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperTextFrameCornerSize",
            .DecimalPlaces = 1,
            .Minimum = 0.0D,
            .Maximum = 20.0D,
            .Increment = 0.5D,
            .Value = 3.0D,
            .Width = 31,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        ' Hosts the corner size editor in the strip at the same 34 px width as the other numeric
        ' hosts.
        TextFrameInspectorCornerSizeHost = New ToolStripControlHost(TextFrameInspectorCornerSizeControl) With {
            .Name = "HostQuestionPaperTextFrameCornerSize",
            .AutoSize = False,
            .Width = 34,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperTextFrameCornerSize", "Corner size (mm)")
        }
        ' Inner padding runs from 0 to 20 mm in 0.5 steps and starts at 2. Like the other editors,
        ' it clamps a typed value to that range, so a typed 25 becomes 20.
        TextFrameInspectorPaddingControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperTextFramePadding",
            .DecimalPlaces = 1,
            .Minimum = 0.0D,
            .Maximum = 20.0D,
            .Increment = 0.5D,
            .Value = 2.0D,
            .Width = 31,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        TextFrameInspectorPaddingHost = New ToolStripControlHost(TextFrameInspectorPaddingControl) With {
            .Name = "HostQuestionPaperTextFramePadding",
            .AutoSize = False,
            .Width = 34,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperTextFramePadding", "Internal padding (mm)")
        }
        ' The front and back buttons reuse the same tooltip keys as the line inspector's front and
        ' back buttons, so both inspectors show the same localized text.
        TextFrameInspectorFrontButton = New ToolStripButton("↑") With {
            .Name = "ButtonQuestionPaperTextFrameFront",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonBringToFront", "Bring to Front")
        }
        TextFrameInspectorBackButton = New ToolStripButton("↓") With {
            .Name = "ButtonQuestionPaperTextFrameBack",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonSendToBack", "Send to Back")
        }
        ' Zero margins pack the buttons edge to edge. The two style combos keep 1 px on the right
        ' so that they do not touch the next item.
        TextFrameInspectorFillButton.Margin = New Padding(0)
        TextFrameInspectorNoFillButton.Margin = New Padding(0)
        TextFrameInspectorBorderButton.Margin = New Padding(0)
        TextFrameInspectorBorderStyle.Margin = New Padding(0, 0, 1, 0)
        TextFrameInspectorCornerStyle.Margin = New Padding(0, 0, 1, 0)
        TextFrameInspectorFrontButton.Margin = New Padding(0)
        TextFrameInspectorBackButton.Margin = New Padding(0)
        ' The add order is the left-to-right order on the strip. It makes thirteen items in four
        ' groups split by separators: fill, border, corners and padding, then stacking order.
        TextFrameInspector.Items.Add(TextFrameInspectorFillButton)
        TextFrameInspector.Items.Add(TextFrameInspectorNoFillButton)
        TextFrameInspector.Items.Add(New ToolStripSeparator)
        TextFrameInspector.Items.Add(TextFrameInspectorBorderButton)
        TextFrameInspector.Items.Add(TextFrameInspectorThicknessHost)
        TextFrameInspector.Items.Add(TextFrameInspectorBorderStyle)
        TextFrameInspector.Items.Add(New ToolStripSeparator)
        TextFrameInspector.Items.Add(TextFrameInspectorCornerStyle)
        TextFrameInspector.Items.Add(TextFrameInspectorCornerSizeHost)
        TextFrameInspector.Items.Add(TextFrameInspectorPaddingHost)
        TextFrameInspector.Items.Add(New ToolStripSeparator)
        TextFrameInspector.Items.Add(TextFrameInspectorFrontButton)
        TextFrameInspector.Items.Add(TextFrameInspectorBackButton)
        ' All initial values and selections above are set before these handlers are attached, so
        ' building the inspector raises no change handlers. Moving the handlers earlier would run
        ' each one during construction.
        AddHandler TextFrameInspectorFillButton.Click, AddressOf TextFrameInspectorFillButton_Click
        AddHandler TextFrameInspectorNoFillButton.Click, AddressOf TextFrameInspectorNoFillButton_Click
        AddHandler TextFrameInspectorBorderButton.Click, AddressOf TextFrameInspectorBorderButton_Click
        AddHandler TextFrameInspectorThicknessControl.ValueChanged, AddressOf TextFrameInspectorThicknessControl_ValueChanged
        AddHandler TextFrameInspectorBorderStyle.SelectedIndexChanged, AddressOf TextFrameInspectorBorderStyle_SelectedIndexChanged
        AddHandler TextFrameInspectorCornerStyle.SelectedIndexChanged, AddressOf TextFrameInspectorCornerStyle_SelectedIndexChanged
        AddHandler TextFrameInspectorCornerSizeControl.ValueChanged, AddressOf TextFrameInspectorCornerSizeControl_ValueChanged
        AddHandler TextFrameInspectorPaddingControl.ValueChanged, AddressOf TextFrameInspectorPaddingControl_ValueChanged
        AddHandler TextFrameInspectorFrontButton.Click, AddressOf TextFrameInspectorFrontButton_Click
        AddHandler TextFrameInspectorBackButton.Click, AddressOf TextFrameInspectorBackButton_Click
        ' The strip fills its host form, so pointer events mostly arrive at the strip. Both the
        ' strip and the host route to the same enter and leave handlers, so no part of the window
        ' goes unnoticed.
        AddHandler TextFrameInspector.MouseEnter, AddressOf TextFrameInspector_MouseEnter
        AddHandler TextFrameInspector.MouseLeave, AddressOf TextFrameInspector_MouseLeave
        AddHandler TextFrameInspectorHost.MouseEnter, AddressOf TextFrameInspector_MouseEnter
        AddHandler TextFrameInspectorHost.MouseLeave, AddressOf TextFrameInspector_MouseLeave
        ' The strip becomes the host form's only child. Its Fill dock makes the strip as large as
        ' the form.
        TextFrameInspectorHost.Controls.Add(TextFrameInspector)
        ' Built like the text frame host: borderless, not in the taskbar, hidden at first, and
        ' placed through Location because StartPosition is Manual.
        LineInspectorHost = New Form With {
            .Name = "FormQuestionPaperLineInspectorHost",
            .FormBorderStyle = FormBorderStyle.None,
            .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual,
            .BackColor = Color.FromArgb(55, 58, 63),
            .AutoSize = False,
            .TopMost = False,
            .Opacity = 1.0R,
            .Visible = False
        }
        ' The same ToolStrip setup as the text frame strip. CanOverflow False again means that
        ' items which do not fit are hidden and not moved to an overflow menu.
        LineInspector = New ToolStrip With {
            .Name = "ToolStripQuestionPaperLineInspector",
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .Visible = True,
            .GripStyle = ToolStripGripStyle.Hidden,
            .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow,
            .CanOverflow = False,
            .BackColor = Color.FromArgb(55, 58, 63),
            .ForeColor = Color.White,
            .RenderMode = ToolStripRenderMode.System,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .Padding = New Padding(1, 0, 1, 0),
            .Margin = New Padding(0),
            .TabStop = False
        }
        ' LineInspectorColorButton_Click recolours this glyph with the colour picked in the
        ' dialog. The button always shows the current stroke colour.
        LineInspectorColorButton = New ToolStripButton("■") With {
            .Name = "ButtonQuestionPaperLineColor",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ForeColor = Color.Black,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperLineColor", "Stroke color")
        }
        ' Stroke width runs from 0.01 to 10 mm with two decimals and 0.05 steps, starting at 0.35.
        ' A typed 12 is clamped to 10.00, and a typed 0 is clamped to 0.01.
        LineInspectorWidthControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperLineWidth",
            .DecimalPlaces = 2,
            .Minimum = 0.01D,
            .Maximum = 10.0D,
            .Increment = 0.05D,
            .Value = 0.35D,
            .Width = 35,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        ' 38 px wide, compared with 34 for the other hosts, because this editor is 35 px wide and
        ' shows two decimal places.
        LineInspectorWidthHost = New ToolStripControlHost(LineInspectorWidthControl) With {
            .Name = "HostQuestionPaperLineWidth",
            .AutoSize = False,
            .Width = 38,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperLineWidth", "Stroke width (mm)")
        }
        ' Four dash styles, from "Solid" at index 0 to "DashDot" at index 3, with "Solid" selected
        ' before the handler is attached.
        LineInspectorStyleCombo = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperLineStyle",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 48,
            .DropDownWidth = 82,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperLineStyle", "Line style")
        }
        LineInspectorStyleCombo.Items.AddRange(New Object() {
                "Solid",
                "Dash",
                "Dot",
                "DashDot"
            })
        LineInspectorStyleCombo.SelectedIndex = 0
        ' Two line types, "Single" and "Double". The gap editor that follows sets the spacing
        ' between the two strokes of a double line.
        LineInspectorTypeCombo = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperLineType",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 48,
            .DropDownWidth = 82,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperLineType", "Line type")
        }
        LineInspectorTypeCombo.Items.AddRange(New Object() {
                "Single",
                "Double"
            })
        LineInspectorTypeCombo.SelectedIndex = 0
        ' The double line gap has a minimum of 0.1 mm, so a gap of zero cannot be entered.
        LineInspectorGapControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperLineGap",
            .DecimalPlaces = 1,
            .Minimum = 0.1D,
            .Maximum = 20.0D,
            .Increment = 0.1D,
            .Value = 1.0D,
            .Width = 31,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        ' Hosts the gap editor beside the type combo, so the gap sits next to the choice it
        ' belongs to.
        LineInspectorGapHost = New ToolStripControlHost(LineInspectorGapControl) With {
            .Name = "HostQuestionPaperLineGap",
            .AutoSize = False,
            .Width = 34,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperLineGap", "Double line gap (mm)")
        }
        ' Start and end caps use the same five names in the same order, so an index means the same
        ' cap in both combos. Keep the two lists in step when adding a cap.
        LineInspectorStartCapCombo = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperLineStartCap",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 47,
            .DropDownWidth = 78,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperLineStartCap", "Start cap")
        }
        LineInspectorStartCapCombo.Items.AddRange(New Object() {
                "None",
                "Round",
                "Square",
                "Arrow",
                "Circle"
            })
        LineInspectorStartCapCombo.SelectedIndex = 0
        LineInspectorEndCapCombo = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperLineEndCap",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 47,
            .DropDownWidth = 78,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperLineEndCap", "End cap")
        }
        LineInspectorEndCapCombo.Items.AddRange(New Object() {
                "None",
                "Round",
                "Square",
                "Arrow",
                "Circle"
            })
        LineInspectorEndCapCombo.SelectedIndex = 0
        ' Opacity is a whole percent from 0 to 100 in steps of 5, and starts fully opaque.
        LineInspectorOpacityControl = New NumericUpDown With {
            .Name = "NumericQuestionPaperLineOpacity",
            .DecimalPlaces = 0,
            .Minimum = 0.0D,
            .Maximum = 100.0D,
            .Increment = 5.0D,
            .Value = 100.0D,
            .Width = 31,
            .Height = 16,
            .TextAlign = HorizontalAlignment.Center,
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = New Font("Segoe UI", 6.0!, FontStyle.Regular)
        }
        ' Hosts the opacity percent editor in the second group, after the caps.
        LineInspectorOpacityHost = New ToolStripControlHost(LineInspectorOpacityControl) With {
            .Name = "HostQuestionPaperLineOpacity",
            .AutoSize = False,
            .Width = 34,
            .Height = 17,
            .Margin = New Padding(0),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.HostQuestionPaperLineOpacity", "Opacity (%)")
        }
        ' Its handler runs the page's bring-to-front script for the selected line. The back
        ' button's handler runs the send-to-back script in the same way.
        LineInspectorFrontButton = New ToolStripButton("↑") With {
            .Name = "ButtonQuestionPaperLineFront",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonBringToFront", "Bring to Front")
        }
        LineInspectorBackButton = New ToolStripButton("↓") With {
            .Name = "ButtonQuestionPaperLineBack",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 22,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonSendToBack", "Send to Back")
        }
        ' Twelve items, in strip order: stroke colour, width, style, type and gap; then the caps
        ' and opacity; then front and back.
        LineInspector.Items.Add(LineInspectorColorButton)
        LineInspector.Items.Add(LineInspectorWidthHost)
        LineInspector.Items.Add(LineInspectorStyleCombo)
        LineInspector.Items.Add(LineInspectorTypeCombo)
        LineInspector.Items.Add(LineInspectorGapHost)
        LineInspector.Items.Add(New ToolStripSeparator)
        LineInspector.Items.Add(LineInspectorStartCapCombo)
        LineInspector.Items.Add(LineInspectorEndCapCombo)
        LineInspector.Items.Add(LineInspectorOpacityHost)
        LineInspector.Items.Add(New ToolStripSeparator)
        LineInspector.Items.Add(LineInspectorFrontButton)
        LineInspector.Items.Add(LineInspectorBackButton)
        ' As with the text frame strip, all starting values and selections are set before these
        ' handlers are attached. Building the line inspector runs none of them.
        AddHandler LineInspectorColorButton.Click, AddressOf LineInspectorColorButton_Click
        AddHandler LineInspectorWidthControl.ValueChanged, AddressOf LineInspectorWidthControl_ValueChanged
        AddHandler LineInspectorStyleCombo.SelectedIndexChanged, AddressOf LineInspectorStyleCombo_SelectedIndexChanged
        AddHandler LineInspectorTypeCombo.SelectedIndexChanged, AddressOf LineInspectorTypeCombo_SelectedIndexChanged
        AddHandler LineInspectorGapControl.ValueChanged, AddressOf LineInspectorGapControl_ValueChanged
        AddHandler LineInspectorStartCapCombo.SelectedIndexChanged, AddressOf LineInspectorStartCapCombo_SelectedIndexChanged
        AddHandler LineInspectorEndCapCombo.SelectedIndexChanged, AddressOf LineInspectorEndCapCombo_SelectedIndexChanged
        AddHandler LineInspectorOpacityControl.ValueChanged, AddressOf LineInspectorOpacityControl_ValueChanged
        AddHandler LineInspectorFrontButton.Click, AddressOf LineInspectorFrontButton_Click
        AddHandler LineInspectorBackButton.Click, AddressOf LineInspectorBackButton_Click
        ' The same mouse enter and leave pairing as the text frame inspector: both the strip and
        ' its host form report to one pair of handlers.
        AddHandler LineInspector.MouseEnter, AddressOf LineInspector_MouseEnter
        AddHandler LineInspector.MouseLeave, AddressOf LineInspector_MouseLeave
        AddHandler LineInspectorHost.MouseEnter, AddressOf LineInspector_MouseEnter
        AddHandler LineInspectorHost.MouseLeave, AddressOf LineInspector_MouseLeave
        LineInspectorHost.Controls.Add(LineInspector)
        ' A custom form type. Its borderless, hidden, manually placed setup matches the other two
        ' inspector hosts.
        TextFormatInspectorHost = New QuestionPaperTextFormatInspectorHostForm With {
            .Name = "FormQuestionPaperTextFormatInspectorHost",
            .FormBorderStyle = FormBorderStyle.None,
            .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual,
            .BackColor = Color.FromArgb(55, 58, 63),
            .AutoSize = False,
            .TopMost = False,
            .Opacity = 1.0R,
            .Visible = False
        }
        ' A custom ToolStrip subclass. It uses a 7 pt font, one point larger than the 6 pt of the
        ' other two inspector strips.
        TextFormatInspector = New QuestionPaperTextFormatToolStrip With {
            .Name = "ToolStripQuestionPaperTextFormatInspector",
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .Visible = True,
            .GripStyle = ToolStripGripStyle.Hidden,
            .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow,
            .CanOverflow = False,
            .BackColor = Color.FromArgb(55, 58, 63),
            .ForeColor = Color.White,
            .RenderMode = ToolStripRenderMode.System,
            .Font = New Font("Segoe UI", 7.0!, FontStyle.Regular),
            .Padding = New Padding(1, 1, 1, 0),
            .Margin = New Padding(0),
            .TabStop = False
        }
        ' Seven paragraph styles, from "Normal text" at index 0 to "Heading 4" at index 6.
        TextFormatInspectorStyle = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperTextStyle",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 92,
            .DropDownWidth = 128,
            .Font = New Font("Segoe UI", 7.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperTextStyle", "Text style - selection or upcoming typing")
        }
        TextFormatInspectorStyle.Items.AddRange(New Object() {
                "Normal text",
                "Title",
                "Subtitle",
                "Heading 1",
                "Heading 2",
                "Heading 3",
                "Heading 4"
            })
        ' Selecting index 0 here picks "Normal text" while no handler is attached yet, so nothing
        ' is sent to the page.
        TextFormatInspectorStyle.SelectedIndex = 0
        ' The style and font combos, and the strip itself, take no Tab stop, so the Tab key skips
        ' them.
        TextFormatInspectorStyle.ComboBox.TabStop = False
        ' Seven font families. Index 0, "Arial", is selected below. The names are passed on as
        ' they are written here.
        TextFormatInspectorFontFamily = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperSelectedTextFontFamily",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 112,
            .DropDownWidth = 165,
            .Font = New Font("Segoe UI", 7.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperSelectedTextFontFamily", "Font family - selection or upcoming typing")
        }
        TextFormatInspectorFontFamily.Items.AddRange(New Object() {
                "Arial",
                "Calibri",
                "Segoe UI",
                "Tahoma",
                "Times New Roman",
                "Traditional Arabic",
                "Simplified Arabic"
            })
        ' Sets "Arial" as the shown font before the SelectedIndexChanged handler is attached.
        TextFormatInspectorFontFamily.SelectedIndex = 0
        TextFormatInspectorFontFamily.ComboBox.TabStop = False
        ' Fifteen sizes, from "8" to "72". They are stored as strings, so code that reads
        ' SelectedItem gets text and has to parse it to get a number.
        TextFormatInspectorFontSize = New ToolStripComboBox With {
            .Name = "ComboQuestionPaperSelectedTextFontSize",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .AutoSize = False,
            .Width = 43,
            .DropDownWidth = 58,
            .Font = New Font("Segoe UI", 7.0!, FontStyle.Regular),
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ComboQuestionPaperSelectedTextFontSize", "Font size (pt) - selection or upcoming typing")
        }
        TextFormatInspectorFontSize.Items.AddRange(New Object() {
                "8",
                "9",
                "10",
                "11",
                "12",
                "14",
                "16",
                "18",
                "20",
                "24",
                "28",
                "32",
                "36",
                "48",
                "72"
            })
        ' This selects by value, so the string must equal one of the items exactly. "12" is index
        ' 4 in the list above.
        TextFormatInspectorFontSize.SelectedItem = "12"
        TextFormatInspectorFontSize.ComboBox.TabStop = False
        ' The bold, italic, underline and strike buttons each show their effect in their own font,
        ' and none has CheckOnClick. Their Checked look changes only when code sets it.
        TextFormatInspectorBoldButton = New ToolStripButton("B") With {
            .Name = "ButtonQuestionPaperSelectedTextBold",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 24,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Bold),
            .CheckOnClick = False,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperSelectedTextBold", "Bold - selection or upcoming typing")
        }
        TextFormatInspectorItalicButton = New ToolStripButton("I") With {
            .Name = "ButtonQuestionPaperSelectedTextItalic",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 24,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Italic),
            .CheckOnClick = False,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperSelectedTextItalic", "Italic - selection or upcoming typing")
        }
        TextFormatInspectorUnderlineButton = New ToolStripButton("U") With {
            .Name = "ButtonQuestionPaperSelectedTextUnderline",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 24,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Underline),
            .CheckOnClick = False,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperSelectedTextUnderline", "Underline - selection or upcoming typing")
        }
        TextFormatInspectorStrikeButton = New ToolStripButton("S") With {
            .Name = "ButtonQuestionPaperSelectedTextStrike",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 24,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Strikeout),
            .CheckOnClick = False,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperSelectedTextStrike", "Strikethrough - selection or upcoming typing")
        }
        ' The "A" glyph's ForeColor works as the text colour swatch. It starts black, like
        ' TextFormatInspectorTextColorValue.
        TextFormatInspectorColorButton = New ToolStripButton("A") With {
            .Name = "ButtonQuestionPaperSelectedTextColor",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = False,
            .Width = 25,
            .Font = New Font("Segoe UI", 8.0!, FontStyle.Bold),
            .ForeColor = Color.Black,
            .ToolTipText = OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperSelectedTextColor", "Text color - selection or upcoming typing")
        }
        ' The right-click menu for text in the page. The constructor only builds it and does not
        ' attach it to any control.
        TextSelectionContextMenu = New ContextMenuStrip With {
            .Name = "ContextMenuQuestionPaperSelectedText"
        }
        ' With both margins off, the items show only their text and shortcut hints, with no icon
        ' or check column.
        TextSelectionContextMenu.ShowImageMargin = False
        TextSelectionContextMenu.ShowCheckMargin = False
        ' This menu is laid out left to right even though much of the surrounding UI is
        ' right-to-left.
        TextSelectionContextMenu.RightToLeft = Windows.Forms.RightToLeft.No
        ' Copy, cut, delete and clear-selected start disabled because they act on a selection.
        ' Paste, select all and clear all need no selection and start enabled.
        TextFormatInspectorCopyMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextCopy", "Copy")) With {
            .Name = "MenuQuestionPaperTextCopy",
            .ShortcutKeyDisplayString = "Ctrl+C",
            .Enabled = False
        }
        ' ShortcutKeyDisplayString only prints the hint beside the item. No ShortcutKeys value is
        ' set, so the menu itself does not bind Ctrl+X or any other key.
        TextFormatInspectorCutMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextCut", "Cut")) With {
            .Name = "MenuQuestionPaperTextCut",
            .ShortcutKeyDisplayString = "Ctrl+X",
            .Enabled = False
        }
        TextFormatInspectorDeleteMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextDelete", "Delete")) With {
            .Name = "MenuQuestionPaperTextDelete",
            .ShortcutKeyDisplayString = "Del",
            .Enabled = False
        }
        ' Has no shortcut hint. It starts disabled, together with copy, cut and delete.
        TextFormatInspectorClearSelectedMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextClearSelected", "Clear selected text")) With {
            .Name = "MenuQuestionPaperTextClearSelected",
            .Enabled = False
        }
        ' Its click pastes the clipboard with formatting: it calls
        ' PasteQuestionPaperClipboardAsync with True. The plain paste item below passes False
        ' instead.
        TextFormatInspectorPasteFormattedMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextPasteFormatted", "Paste with formatting")) With {
            .Name = "MenuQuestionPaperTextPasteFormatted",
            .ShortcutKeyDisplayString = "Ctrl+V"
        }
        TextFormatInspectorPastePlainMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextPastePlain", "Paste without formatting")) With {
            .Name = "MenuQuestionPaperTextPastePlain",
            .ShortcutKeyDisplayString = "Ctrl+Shift+V"
        }
        TextFormatInspectorSelectAllMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextSelectAll", "Select All")) With {
            .Name = "MenuQuestionPaperTextSelectAll",
            .ShortcutKeyDisplayString = "Ctrl+A"
        }
        ' Its click runs the page's clear-all script and then returns keyboard focus to the
        ' editor.
        TextFormatInspectorClearAllMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperTextClearAll", "Clear all text")) With {
            .Name = "MenuQuestionPaperTextClearAll"
        }
        ' Menu order: four selection commands, a separator, the two paste commands, a separator,
        ' then select all and clear all.
        TextSelectionContextMenu.Items.Add(TextFormatInspectorCopyMenuItem)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorCutMenuItem)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorDeleteMenuItem)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorClearSelectedMenuItem)
        TextSelectionContextMenu.Items.Add(New ToolStripSeparator)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorPasteFormattedMenuItem)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorPastePlainMenuItem)
        TextSelectionContextMenu.Items.Add(New ToolStripSeparator)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorSelectAllMenuItem)
        TextSelectionContextMenu.Items.Add(TextFormatInspectorClearAllMenuItem)
        ' Eleven items on the strip: style, then font family and size, then the four effect
        ' buttons, then the colour button, with separators between the groups.
        TextFormatInspector.Items.Add(TextFormatInspectorStyle)
        TextFormatInspector.Items.Add(New ToolStripSeparator)
        TextFormatInspector.Items.Add(TextFormatInspectorFontFamily)
        TextFormatInspector.Items.Add(TextFormatInspectorFontSize)
        TextFormatInspector.Items.Add(New ToolStripSeparator)
        TextFormatInspector.Items.Add(TextFormatInspectorBoldButton)
        TextFormatInspector.Items.Add(TextFormatInspectorItalicButton)
        TextFormatInspector.Items.Add(TextFormatInspectorUnderlineButton)
        TextFormatInspector.Items.Add(TextFormatInspectorStrikeButton)
        TextFormatInspector.Items.Add(New ToolStripSeparator)
        TextFormatInspector.Items.Add(TextFormatInspectorColorButton)
        ' Every handler is attached after the combos' starting selections, so the inspector's
        ' initial state sends nothing to the page.
        AddHandler TextFormatInspectorStyle.SelectedIndexChanged, AddressOf TextFormatInspectorStyle_SelectedIndexChanged
        AddHandler TextFormatInspectorFontFamily.SelectedIndexChanged, AddressOf TextFormatInspectorFontFamily_SelectedIndexChanged
        AddHandler TextFormatInspectorFontSize.SelectedIndexChanged, AddressOf TextFormatInspectorFontSize_SelectedIndexChanged
        AddHandler TextFormatInspectorBoldButton.Click, AddressOf TextFormatInspectorBoldButton_Click
        AddHandler TextFormatInspectorItalicButton.Click, AddressOf TextFormatInspectorItalicButton_Click
        AddHandler TextFormatInspectorUnderlineButton.Click, AddressOf TextFormatInspectorUnderlineButton_Click
        AddHandler TextFormatInspectorStrikeButton.Click, AddressOf TextFormatInspectorStrikeButton_Click
        AddHandler TextFormatInspectorColorButton.Click, AddressOf TextFormatInspectorColorButton_Click
        AddHandler TextFormatInspectorCopyMenuItem.Click, AddressOf TextFormatInspectorCopyMenuItem_Click
        AddHandler TextFormatInspectorCutMenuItem.Click, AddressOf TextFormatInspectorCutMenuItem_Click
        AddHandler TextFormatInspectorDeleteMenuItem.Click, AddressOf TextFormatInspectorDeleteMenuItem_Click
        AddHandler TextFormatInspectorClearSelectedMenuItem.Click, AddressOf TextFormatInspectorClearSelectedMenuItem_Click
        AddHandler TextFormatInspectorPasteFormattedMenuItem.Click, AddressOf TextFormatInspectorPasteFormattedMenuItem_Click
        AddHandler TextFormatInspectorPastePlainMenuItem.Click, AddressOf TextFormatInspectorPastePlainMenuItem_Click
        AddHandler TextFormatInspectorSelectAllMenuItem.Click, AddressOf TextFormatInspectorSelectAllMenuItem_Click
        AddHandler TextFormatInspectorClearAllMenuItem.Click, AddressOf TextFormatInspectorClearAllMenuItem_Click
        ' Puts the strip into its host form, the last of the three inspector forms to be filled.
        TextFormatInspectorHost.Controls.Add(TextFormatInspector)
        ' Application.AddMessageFilter sees messages from the application's message loop before
        ' they reach any window, not only this control's. The filter holds a reference to this
        ' control and stays registered until Application.RemoveMessageFilter is called with the
        ' same instance.
        LineSnapAltMessageFilter = New QuestionPaperLineSnapAltMessageFilter(Me)
        Application.AddMessageFilter(LineSnapAltMessageFilter)
        ' Shared by the three direction buttons through their ContextMenuStrip property.
        ' Right-clicking any of them opens the same instance.
        DocumentDirectionContextMenu = New ContextMenuStrip With {
            .Name = "ContextMenuQuestionPaperDocumentDirection"
        }
        DocumentDirectionContextMenu.ShowImageMargin = False
        ' The check margin shows which default direction is current. CheckOnClick is False on the
        ' items, so a click never toggles a check by itself; only code sets the checks.
        DocumentDirectionContextMenu.ShowCheckMargin = True
        ' The three items cover right-to-left, automatic and left-to-right. Each has its own click
        ' handler, attached further down.
        DocumentDirectionRtlMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T(
                "QuestionPaper.MenuQuestionPaperDocumentDirectionRtl",
                "Default document direction: right-to-left")) With {
            .Name = "MenuQuestionPaperDocumentDirectionRtl",
            .CheckOnClick = False
        }
        DocumentDirectionAutoMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T(
                "QuestionPaper.MenuQuestionPaperDocumentDirectionAuto",
                "Default document direction: automatic")) With {
            .Name = "MenuQuestionPaperDocumentDirectionAuto",
            .CheckOnClick = False
        }
        DocumentDirectionLtrMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T(
                "QuestionPaper.MenuQuestionPaperDocumentDirectionLtr",
                "Default document direction: left-to-right")) With {
            .Name = "MenuQuestionPaperDocumentDirectionLtr",
            .CheckOnClick = False
        }
        ' The menu lists the items in the same right-to-left, automatic, left-to-right order as
        ' the toolbox buttons.
        DocumentDirectionContextMenu.Items.AddRange(New ToolStripItem() {
            DocumentDirectionRtlMenuItem,
            DocumentDirectionAutoMenuItem,
            DocumentDirectionLtrMenuItem})
        ' No check margin, so the numbering items never show a current-style mark. The menu is
        ' laid out left to right.
        NumberingContextMenu = New ContextMenuStrip With {
            .Name = "ContextMenuQuestionPaperNumbering"
        }
        NumberingContextMenu.ShowImageMargin = False
        NumberingContextMenu.ShowCheckMargin = False
        NumberingContextMenu.RightToLeft = Windows.Forms.RightToLeft.No
        ' Each style item is built by CreateNumberingMenuItem from a control name, a label showing
        ' sample markers, and one QuestionPaperNumberingStyle value.
        NumberingDecimalMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingDecimal",
            "Western Numbers    1. 2. 3. 4.",
            QuestionPaperNumberingStyle.WesternDigits)
        NumberingUpperLatinMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingUpperLatin",
            "Uppercase Letters    A. B. C. D.",
            QuestionPaperNumberingStyle.UpperLatin)
        NumberingLowerLatinMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingLowerLatin",
            "Lowercase Letters    a. b. c. d.",
            QuestionPaperNumberingStyle.LowerLatin)
        NumberingUpperRomanMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingUpperRoman",
            "Uppercase Roman    I. II. III. IV.",
            QuestionPaperNumberingStyle.UpperRoman)
        NumberingLowerRomanMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingLowerRoman",
            "Lowercase Roman    i. ii. iii. iv.",
            QuestionPaperNumberingStyle.LowerRoman)
        NumberingBulletMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingBullet",
            "Bullet    ●",
            QuestionPaperNumberingStyle.Bullet)
        NumberingDiamondMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingDiamond",
            "Diamond    ❖",
            QuestionPaperNumberingStyle.Diamond)
        NumberingSquareMenuItem = CreateNumberingMenuItem(
            "MenuQuestionPaperNumberingSquare",
            "Square    □",
            QuestionPaperNumberingStyle.Square)
        ' The only numbering item built directly and not by CreateNumberingMenuItem. Its caption
        ' goes through OMRLanguageBridge.T.
        NumberingCustomizeMenuItem = New ToolStripMenuItem(
            OMRLanguageBridge.T("QuestionPaper.MenuQuestionPaperNumberingCustomize", "Customize...")) With {
            .Name = "MenuQuestionPaperNumberingCustomize"
        }
        ' Five ordered styles, a separator, three symbol styles, a separator, and then Customize.
        NumberingContextMenu.Items.AddRange(New ToolStripItem() {
            NumberingDecimalMenuItem,
            NumberingUpperLatinMenuItem,
            NumberingLowerLatinMenuItem,
            NumberingUpperRomanMenuItem,
            NumberingLowerRomanMenuItem,
            New ToolStripSeparator,
            NumberingBulletMenuItem,
            NumberingDiamondMenuItem,
            NumberingSquareMenuItem,
            New ToolStripSeparator,
            NumberingCustomizeMenuItem})
        ' CreateTextToolboxButton takes a control name, a fallback caption, tooltip text and an
        ' icon file name, in that order. The caption is what shows while no image is loaded.
        ToolboxDirectionRtlButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextRtl",
            "RTL",
            "Right-to-left paragraph direction",
            TextDirectionRtlIconFileName)
        ToolboxDirectionAutoButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextAuto",
            "A",
            "Automatic paragraph direction",
            TextDirectionAutoIconFileName)
        ToolboxDirectionLtrButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextLtr",
            "LTR",
            "Left-to-right paragraph direction",
            TextDirectionLtrIconFileName)
        ToolboxAlignLeftButton = CreateTextToolboxButton(
            "ButtonQuestionPaperAlignLeft",
            "L",
            "Align left",
            TextAlignLeftIconFileName)
        ToolboxAlignCenterButton = CreateTextToolboxButton(
            "ButtonQuestionPaperAlignCenter",
            "C",
            "Align center",
            TextAlignCenterIconFileName)
        ToolboxAlignRightButton = CreateTextToolboxButton(
            "ButtonQuestionPaperAlignRight",
            "R",
            "Align right",
            TextAlignRightIconFileName)
        ToolboxAlignJustifyButton = CreateTextToolboxButton(
            "ButtonQuestionPaperAlignJustify",
            "J",
            "Justify / stretch selected paragraph",
            TextAlignJustifyIconFileName)
        ' Numbering is applied through the button's click handler. The numbering menu is not
        ' assigned as this button's ContextMenuStrip here.
        ToolboxNumberingButton = CreateTextToolboxButton(
            "ButtonQuestionPaperNumbering",
            "1.",
            "Number selected paragraphs",
            TextNumberingIconFileName)
        ToolboxTextPropertiesButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextProperties",
            "T",
            "Text Properties - selected text only",
            TextPropertiesIconFileName)
        ' This is a second icon source, used only when CreateTextToolboxButton produced no image.
        ' The text is cleared only once an image is set, so if both sources fail the button still
        ' shows "T".
        If ToolboxTextPropertiesButton.Image Is Nothing Then
            Dim textPropertiesImage = LoadQuestionPaperTextPropertiesIcon()
            If textPropertiesImage IsNot Nothing Then
                ToolboxTextPropertiesButton.Image = textPropertiesImage
                ToolboxTextPropertiesButton.Text = String.Empty
            End If
        End If
        ' Like the text properties button, it falls back to a second icon loader when the file
        ' name gives no image. The caption is cleared only if that loader returns an image.
        ToolboxPageBackgroundButton = CreateTextToolboxButton(
            "ButtonQuestionPaperPageBackground",
            "BG",
            "Page Background Color - applies to all pages",
            PageBackgroundIconFileName)
        If ToolboxPageBackgroundButton.Image Is Nothing Then
            Dim pageBackgroundImage = LoadQuestionPaperPageBackgroundIcon()
            If pageBackgroundImage IsNot Nothing Then
                ToolboxPageBackgroundButton.Image = pageBackgroundImage
                ToolboxPageBackgroundButton.Text = String.Empty
            End If
        End If
        ' No fallback loader follows, so if CreateTextToolboxButton sets no image, the button
        ' keeps showing its "▣" caption.
        ToolboxPageBorderButton = CreateTextToolboxButton(
            "ButtonQuestionPaperPageBorder",
            "▣",
            "Page Border and Writing Margins - applies to all pages",
            PageBorderIconFileName)
        ' This passes no icon file name, so the icon comes only from the loader below. That is why
        ' the load here is unconditional, not a fallback.
        ToolboxAnswerWatermarkButton = CreateTextToolboxButton(
            "ButtonQuestionPaperAnswerWatermark",
            "A",
            "Answers and Watermark Settings",
            String.Empty)
        Dim answerWatermarkImage = LoadQuestionPaperAnswerWatermarkIcon()
        If answerWatermarkImage IsNot Nothing Then
            ToolboxAnswerWatermarkButton.Image = answerWatermarkImage
            ToolboxAnswerWatermarkButton.Text = String.Empty
        End If
        ' No fallback loader either, so without an image the button keeps its "▢" caption.
        ToolboxTextFrameButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextFrame",
            "▢",
            "Draw Text Frame",
            TextFrameIconFileName)
        ToolboxTextObjectButton = CreateTextToolboxButton(
            "ButtonQuestionPaperTextObject",
            "T",
            "Add Text Object - click page to place; double-click object to edit",
            TextObjectIconFileName)
        ' The fallback has the same shape as the others: a second loader is tried only when the
        ' file-based image is missing, and the "T" caption is cleared only if it succeeds.
        If ToolboxTextObjectButton.Image Is Nothing Then
            Dim textObjectImage = LoadQuestionPaperTextObjectIcon()
            If textObjectImage IsNot Nothing Then
                ToolboxTextObjectButton.Image = textObjectImage
                ToolboxTextObjectButton.Text = String.Empty
            End If
        End If
        ToolboxPictureObjectButton = CreateTextToolboxButton(
            "ButtonQuestionPaperPictureObject",
            "▧",
            "Add Picture - choose an image file",
            PictureObjectIconFileName)
        If ToolboxPictureObjectButton.Image Is Nothing Then
            Dim pictureObjectImage = LoadQuestionPaperPictureObjectIcon()
            If pictureObjectImage IsNot Nothing Then
                ToolboxPictureObjectButton.Image = pictureObjectImage
                ToolboxPictureObjectButton.Text = String.Empty
            End If
        End If
        ' Its fallback caption is the whole word "Geometry", so it needs the loaded icon to fit a
        ' toolbox button.
        ToolboxGeometryDrawingButton = CreateTextToolboxButton(
            "ButtonQuestionPaperGeometryDrawing",
            "Geometry",
            "Open geometry drawing tools",
            GeometryDrawingIconFileName)
        If ToolboxGeometryDrawingButton.Image Is Nothing Then
            Dim geometryDrawingImage = LoadQuestionPaperGeometryDrawingIcon()
            If geometryDrawingImage IsNot Nothing Then
                ToolboxGeometryDrawingButton.Image = geometryDrawingImage
                ToolboxGeometryDrawingButton.Text = String.Empty
            End If
        End If
        ' No fallback loader, so without an image the "─" caption stays.
        ToolboxLineButton = CreateTextToolboxButton(
            "ButtonQuestionPaperLine",
            "─",
            "Draw Line",
            LineIconFileName)
        ' The localized text is fetched once and reused for the accessible name, the accessible
        ' description and the tooltip, so all three agree.
        Dim objectSnapToolTip = OMRLanguageBridge.T(
            "ToolTips.ButtonObjectSnap",
            "Object Snap - click ON/OFF | hold Alt to arm")
        ' The snap button is a different control type and is not built by CreateTextToolboxButton,
        ' so its size, tooltip and accessible text are set here. It starts inactive, with the
        ' inactive icon (False), in line with LineSnapEnabledValue starting False.
        ToolboxObjectSnapButton = New OMRObjectSnapToggleButton() With {
            .Name = "ButtonQuestionPaperObjectSnap",
            .AccessibleName = objectSnapToolTip,
            .AccessibleDescription = objectSnapToolTip,
            .Size = New Size(TextToolboxButtonSize, TextToolboxButtonSize),
            .IsActive = False,
            .ToolImage = LoadQuestionPaperObjectSnapIcon(False)
        }
        ' Registered on the same shared ToolTip as the grip and the direction buttons.
        FloatingTextToolTip.SetToolTip(ToolboxObjectSnapButton, objectSnapToolTip)
        ' All three direction buttons share one context menu. Left-click sets the paragraph
        ' direction; right-click sets the document's default direction.
        ToolboxDirectionRtlButton.ContextMenuStrip = DocumentDirectionContextMenu
        ToolboxDirectionAutoButton.ContextMenuStrip = DocumentDirectionContextMenu
        ToolboxDirectionLtrButton.ContextMenuStrip = DocumentDirectionContextMenu
        ' Neither separator gets a size here. The toolbox layout calls after construction size and
        ' place them.
        FloatingTextToolboxSeparator = New Panel With {
            .Name = "PanelQuestionPaperTextToolboxSeparator",
            .BackColor = Color.FromArgb(128, 130, 134),
            .Margin = New Padding(0),
            .TabStop = False
        }
        FloatingTextToolboxPageSeparator = New Panel With {
            .Name = "PanelQuestionPaperPageToolboxSeparator",
            .BackColor = Color.FromArgb(128, 130, 134),
            .Margin = New Padding(0),
            .TabStop = False
        }
        ' These tooltips go through OMRLanguageBridge.T, which is given a key and an English text,
        ' the same English text the direction buttons got as tooltip text when they were created.
        FloatingTextToolTip.SetToolTip(
            FloatingTextToolboxGrip,
            OMRLanguageBridge.T("ToolTips.QuestionPaperTextToolboxGrip", "Drag toolbox"))
        FloatingTextToolTip.SetToolTip(
            ToolboxDirectionRtlButton,
            OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextRtl", "Right-to-left paragraph direction"))
        FloatingTextToolTip.SetToolTip(
            ToolboxDirectionAutoButton,
            OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextAuto", "Automatic paragraph direction"))
        FloatingTextToolTip.SetToolTip(
            ToolboxDirectionLtrButton,
            OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperTextLtr", "Left-to-right paragraph direction"))
        ' The add order sets each child's index in Controls and its z-order. None of the children
        ' is docked, so their positions come from the toolbox layout calls made after all of them
        ' are added. Twenty-one controls go in: the grip, nineteen buttons and the two separators.
        FloatingTextToolbox.Controls.Add(FloatingTextToolboxGrip)
        FloatingTextToolbox.Controls.Add(ToolboxDirectionRtlButton)
        FloatingTextToolbox.Controls.Add(ToolboxDirectionAutoButton)
        FloatingTextToolbox.Controls.Add(ToolboxDirectionLtrButton)
        FloatingTextToolbox.Controls.Add(FloatingTextToolboxSeparator)
        FloatingTextToolbox.Controls.Add(ToolboxAlignLeftButton)
        FloatingTextToolbox.Controls.Add(ToolboxAlignCenterButton)
        FloatingTextToolbox.Controls.Add(ToolboxAlignRightButton)
        FloatingTextToolbox.Controls.Add(ToolboxAlignJustifyButton)
        FloatingTextToolbox.Controls.Add(ToolboxNumberingButton)
        FloatingTextToolbox.Controls.Add(ToolboxTextPropertiesButton)
        FloatingTextToolbox.Controls.Add(FloatingTextToolboxPageSeparator)
        FloatingTextToolbox.Controls.Add(ToolboxPageBackgroundButton)
        FloatingTextToolbox.Controls.Add(ToolboxPageBorderButton)
        FloatingTextToolbox.Controls.Add(ToolboxAnswerWatermarkButton)
        FloatingTextToolbox.Controls.Add(ToolboxTextFrameButton)
        FloatingTextToolbox.Controls.Add(ToolboxTextObjectButton)
        FloatingTextToolbox.Controls.Add(ToolboxPictureObjectButton)
        FloatingTextToolbox.Controls.Add(ToolboxGeometryDrawingButton)
        FloatingTextToolbox.Controls.Add(ToolboxLineButton)
        FloatingTextToolbox.Controls.Add(ToolboxObjectSnapButton)
        ' This runs after the toolbox buttons exist, because it changes the page background
        ' button's tooltip.
        UpdatePageBackgroundButtonToolTip()
        ' MouseCaptureChanged fires when the grip loses mouse capture, for example to another
        ' window. A drag can then end without MouseUp, so that handler also sees the end of a
        ' drag.
        AddHandler FloatingTextToolboxGrip.MouseDown, AddressOf FloatingTextToolboxGrip_MouseDown
        AddHandler FloatingTextToolboxGrip.MouseMove, AddressOf FloatingTextToolboxGrip_MouseMove
        AddHandler FloatingTextToolboxGrip.MouseUp, AddressOf FloatingTextToolboxGrip_MouseUp
        AddHandler FloatingTextToolboxGrip.MouseCaptureChanged, AddressOf FloatingTextToolboxGrip_MouseCaptureChanged
        ' Left-click on a direction button runs its own handler. Right-click opens the shared
        ' direction menu.
        AddHandler ToolboxDirectionRtlButton.Click, AddressOf ToolboxDirectionRtlButton_Click
        AddHandler ToolboxDirectionAutoButton.Click, AddressOf ToolboxDirectionAutoButton_Click
        AddHandler ToolboxDirectionLtrButton.Click, AddressOf ToolboxDirectionLtrButton_Click
        AddHandler ToolboxAlignLeftButton.Click, AddressOf ToolboxAlignLeftButton_Click
        AddHandler ToolboxAlignCenterButton.Click, AddressOf ToolboxAlignCenterButton_Click
        AddHandler ToolboxAlignRightButton.Click, AddressOf ToolboxAlignRightButton_Click
        AddHandler ToolboxAlignJustifyButton.Click, AddressOf ToolboxAlignJustifyButton_Click
        AddHandler ToolboxNumberingButton.Click, AddressOf ToolboxNumberingButton_Click
        AddHandler ToolboxTextPropertiesButton.Click, AddressOf ToolboxTextPropertiesButton_Click
        AddHandler ToolboxPageBackgroundButton.Click, AddressOf ToolboxPageBackgroundButton_Click
        AddHandler ToolboxPageBorderButton.Click, AddressOf ToolboxPageBorderButton_Click
        AddHandler ToolboxAnswerWatermarkButton.Click, AddressOf ToolboxAnswerWatermarkButton_Click
        AddHandler ToolboxTextFrameButton.Click, AddressOf ToolboxTextFrameButton_Click
        AddHandler ToolboxTextObjectButton.Click, AddressOf ToolboxTextObjectButton_Click
        AddHandler ToolboxPictureObjectButton.Click, AddressOf ToolboxPictureObjectButton_Click
        AddHandler ToolboxGeometryDrawingButton.Click, AddressOf ToolboxGeometryDrawingButton_Click
        AddHandler ToolboxLineButton.Click, AddressOf ToolboxLineButton_Click
        AddHandler ToolboxObjectSnapButton.Click, AddressOf ToolboxObjectSnapButton_Click
        ' The eight style items share one click handler. Customize has its own handler and is not
        ' in this list.
        For Each numberingMenuItem In {
            NumberingDecimalMenuItem,
            NumberingUpperLatinMenuItem,
            NumberingLowerLatinMenuItem,
            NumberingUpperRomanMenuItem,
            NumberingLowerRomanMenuItem,
            NumberingBulletMenuItem,
            NumberingDiamondMenuItem,
            NumberingSquareMenuItem}
            AddHandler numberingMenuItem.Click, AddressOf NumberingMenuItem_Click
        Next
        ' Customize gets its own handler. It is not in the shared loop above.
        AddHandler NumberingCustomizeMenuItem.Click, AddressOf NumberingCustomizeMenuItem_Click
        ' Opening is raised each time just before the direction menu appears. The handler can
        ' update the items or set e.Cancel to keep the menu closed.
        AddHandler DocumentDirectionContextMenu.Opening, AddressOf DocumentDirectionContextMenu_Opening
        AddHandler DocumentDirectionRtlMenuItem.Click, AddressOf DocumentDirectionRtlMenuItem_Click
        AddHandler DocumentDirectionAutoMenuItem.Click, AddressOf DocumentDirectionAutoMenuItem_Click
        AddHandler DocumentDirectionLtrMenuItem.Click, AddressOf DocumentDirectionLtrMenuItem_Click
        ' The toolbox joins the workspace after the WebView, as a sibling and not as a child of
        ' the WebView.
        PanelWorkspace.Controls.Add(FloatingTextToolbox)
        ' PanelWorkspace.Resize also gets PanelWorkspace_Resize further down. Event handlers run
        ' in the order they were added, so this inspector handler runs first.
        AddHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_TextFrameInspectorResize
        ' Resizing the WebView document runs this handler as well, in addition to the workspace
        ' Resize handlers.
        AddHandler WebViewDocument.Resize, AddressOf WebViewDocument_TextFrameInspectorResize
        ' The WebView was added to PanelWorkspace before the toolbox, so it would sit above the
        ' toolbox and cover it. These two calls put the toolbox on top of the filled WebView.
        WebViewDocument.SendToBack()
        FloatingTextToolbox.BringToFront()
        ' Both layout calls run once now with the starting toolbox fields: dock state Top,
        ' horizontal orientation and top offset 8. Those values are already set, because field
        ' initializers run before the constructor body.
        ApplyFloatingTextToolboxLayout()
        ApplyFloatingTextToolboxDockLayout()
        ' This reads defaults from DocumentModelValue, so the model must be created before this
        ' call, as it is at the top of the constructor.
        UpdateFloatingTextToolboxVisualState(
            DocumentModelValue.DefaultTextDirection,
            DocumentModelValue.DefaultTextAlignment)
        ' The direction menu checks are set once here, from the model's defaults.
        UpdateDocumentDirectionMenuChecks()
        ' Both timers are created stopped. Interval is in milliseconds, and nothing in this
        ' constructor starts either timer.
        InitialViewportFitTimer = New System.Windows.Forms.Timer With {
            .Interval = InitialViewportFitDelayMilliseconds
        }
        ' The fit timer's Tick goes to InitialViewportFitTimer_Tick. It only runs once other code
        ' starts the timer.
        AddHandler InitialViewportFitTimer.Tick, AddressOf InitialViewportFitTimer_Tick
        ' A 30 ms interval gives about 33 ticks a second while the timer runs. It starts stopped,
        ' like the fit timer.
        QuestionBankDragTimer = New System.Windows.Forms.Timer With {
            .Interval = 30
        }
        AddHandler QuestionBankDragTimer.Tick, AddressOf QuestionBankDragTimer_Tick
        ' Cell placement by (column, row): corner at 0,0, horizontal ruler at 1,0, vertical ruler
        ' at 0,1, and workspace at 1,1.
        TableViewportLayout.Controls.Add(RulerCorner, 0, 0)
        TableViewportLayout.Controls.Add(HorizontalRuler, 1, 0)
        TableViewportLayout.Controls.Add(VerticalRuler, 0, 1)
        TableViewportLayout.Controls.Add(PanelWorkspace, 1, 1)
        ' Docking runs from the last-added control to the first. PanelPages docks first and takes
        ' the full height on the left, the status label then spans the remaining width at the
        ' bottom, and the viewport table fills what is left. Changing this order changes which
        ' panel gets the corners.
        Controls.Add(TableViewportLayout)
        Controls.Add(LabelPageStatus)
        Controls.Add(PanelPages)
        ' The page buttons and the page list get their handlers only now. Clicks or selections
        ' before this point would go unhandled.
        AddHandler ButtonAddPage.Click, AddressOf ButtonAddPage_Click
        AddHandler ButtonDeletePage.Click, AddressOf ButtonDeletePage_Click
        AddHandler ButtonPreviousPage.Click, AddressOf ButtonPreviousPage_Click
        AddHandler ButtonNextPage.Click, AddressOf ButtonNextPage_Click
        ' Attached before RefreshPageList runs below, so a selection made while the list is filled
        ' reaches ListBoxPages_SelectedIndexChanged.
        AddHandler ListBoxPages.SelectedIndexChanged, AddressOf ListBoxPages_SelectedIndexChanged
        ' Needed because the list is OwnerDrawFixed. Without this DrawItem handler, its rows would
        ' show no text.
        AddHandler ListBoxPages.DrawItem, AddressOf ListBoxPages_DrawItem
        AddHandler ComboBoxQuestionBankType.SelectedIndexChanged, AddressOf ComboBoxQuestionBankType_SelectedIndexChanged
        AddHandler TextBoxQuestionBankSearch.TextChanged, AddressOf TextBoxQuestionBankSearch_TextChanged
        ' The second Resize handler on the workspace. It runs after
        ' PanelWorkspace_TextFrameInspectorResize, because handlers run in the order they were
        ' added.
        AddHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_Resize
        ' VisibleChanged and ParentChanged on the designer itself let later code react when the
        ' control is shown, hidden or moved to another container.
        AddHandler VisibleChanged, AddressOf UserControlQuestionPaperDesigner_VisibleChanged
        AddHandler ParentChanged, AddressOf UserControlQuestionPaperDesigner_ParentChanged

        ' The page list, the question bank types, the command states, the status line and the
        ' rulers are filled in that order. The model and every control they touch exist by now.
        RefreshPageList()
        LoadQuestionBankTypes()
        UpdatePageCommandStates()
        UpdatePageStatus()
        UpdateRulers()
        ' A constructor cannot Await, so WebView2 initialization is only started here and finishes
        ' later.
        StartWebViewInitialization()
        ' Runs after the page list is built. The undo and redo lists already exist from their
        ' field initializers.
        ResetUndoRedoHistory()
        ' Localized text and tooltips are applied once for the current language. The
        ' LanguageChanged subscription covers later changes.
        ApplyLocalizedText()
        ApplyLocalizedToolTips()
        ' The handler keeps a reference to this control for as long as it stays attached to
        ' OMRLanguageBridge.LanguageChanged.
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged
    End Sub

    ''' <summary>
    ''' ReadOnly fixes only the list references. Entries can still be added, removed and cleared.
    ''' </summary>
    Private ReadOnly QuestionPaperUndoHistory As New List(Of QuestionPaperHistoryEntry)
    ''' <summary>
    ''' Redo entries live in a second list of the same entry type, apart from the undo entries.
    ''' </summary>
    Private ReadOnly QuestionPaperRedoHistory As New List(Of QuestionPaperHistoryEntry)
    ''' <summary>
    ''' CA1805 reports fields initialized explicitly to their type's default value. These
    ''' suppressions keep the explicit initializers for readability.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private IsApplyingQuestionPaperHistorySnapshot As Boolean = False
    ''' <summary>
    ''' The toolbox starts docked at the top, horizontal, at this top offset; dragging and docking
    ''' change these values.
    ''' </summary>
    Private ToolboxDockStateValue As QuestionPaperToolboxDockState = QuestionPaperToolboxDockState.Top
    ''' <summary>
    ''' Horizontal matches the starting Top dock. ToolboxDragStartOrientation and the drag fields
    ''' record the state during a drag.
    ''' </summary>
    Private ToolboxOrientationValue As QuestionPaperToolboxOrientation = QuestionPaperToolboxOrientation.Horizontal
    Private ToolboxLeftValue As Integer = -1
    ''' <summary>
    ''' Starts at the 8 px outer margin, so the docked toolbox begins 8 px below the workspace top.
    ''' </summary>
    Private ToolboxTopValue As Integer = TextToolboxOuterMargin
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private HasCustomToolboxPlacement As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorSyncing As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorFillColorValue As Color = Color.White
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorBorderColorValue As Color = Color.FromArgb(85, 85, 85)
    ''' <summary>
    ''' Starts True, so frames begin with no fill even though the fill swatch and
    ''' TextFrameInspectorFillColorValue hold white.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorNoFillValue As Boolean = True
    ''' <summary>
    ''' Rectangle.Empty is a real value (0, 0, 0, 0). TextFrameInspectorHasFrameRectangle is kept
    ''' apart from it to record whether a frame rectangle is known at all. The line inspector pair
    ''' further down works the same way.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorFrameRectangle As Rectangle = Rectangle.Empty
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameInspectorHasFrameRectangle As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFormatInspectorTextColorValue As Color = Color.Black
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFormatInspectorSyncing As Boolean = False
    ''' <summary>
    ''' Initial count 1 with a maximum of 1 lets one caller hold it at a time; a second waiter
    ''' blocks until Release. Calling Release without a matching wait throws SemaphoreFullException.
    ''' </summary>
    Private ReadOnly TextFormatCommandSemaphore As New System.Threading.SemaphoreSlim(1, 1)
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFormatInspectorHasSelectionRectangle As Boolean = False
    ''' <summary>
    ''' Starts False, in line with the copy, cut, delete and clear-selected menu items starting
    ''' disabled.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFormatInspectorHasSelectedText As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineInspectorSyncing As Boolean = False
    ''' <summary>
    ''' The colour dialog in LineInspectorColorButton_Click opens with this value. After each OK it
    ''' holds the last chosen colour.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineInspectorColorValue As Color = Color.Black
    ''' <summary>
    ''' Paired with LineInspectorHasLineRectangle, as for the frame rectangle: the Boolean says
    ''' whether this rectangle holds a known line.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineInspectorLineRectangle As Rectangle = Rectangle.Empty
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineInspectorHasLineRectangle As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineDrawModeActiveValue As Boolean = False
    ''' <summary>
    ''' Flipped by ToolboxObjectSnapButton_Click. It starts False, like the snap button's IsActive.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineSnapEnabledValue As Boolean = False
    ''' <summary>
    ''' Cleared by ToolboxObjectSnapButton_Click whenever snapping is switched off. Turning snapping
    ''' back on starts with no Alt press recorded.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private LineSnapAltPhysicalDown As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperObjectSnapVisualInitializedValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperObjectSnapVisualArmedValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextFrameDrawModeActiveValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TextObjectAddModeActiveValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ToolboxDragActive As Boolean = False
    Private ToolboxDragPointerId As UInteger
    Private ToolboxDragOffset As Point
    ''' <summary>
    ''' Floating is the starting preview during a drag. The real dock state starts as Top.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ToolboxDragPreviewDock As QuestionPaperToolboxDockState = QuestionPaperToolboxDockState.Floating
    ''' <summary>
    ''' Not ReadOnly. It is assigned once in the constructor with a 30 ms interval.
    ''' </summary>
    Private QuestionBankDragTimer As System.Windows.Forms.Timer
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionBankInsertionFontSizePt As Integer = 0
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionBankPanelError As String = String.Empty
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionBankPanelHostValue As Control = Nothing
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private HasAppliedInitialAnswerSheetViewportFit As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private HasUserAdjustedViewportPosition As Boolean = False

    ''' <summary>
    ''' An auto-implemented property. Visual Basic generates a hidden backing field named
    ''' _HideFirstQuestionPaperFrameValue and sets it to True along with the other field
    ''' initializers.
    ''' </summary>
    Private Property HideFirstQuestionPaperFrameValue As Boolean = True
    ''' <summary>
    ''' The view starts at 100 percent zoom.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ViewportZoomPercentValue As Integer = 100

    ''' <summary>
    ''' The page grid starts hidden. Its opacity still starts at DefaultViewportGridOpacityPercent,
    ''' 35, so showing the grid uses that value until it is changed.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ViewportPageGridVisibleValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ViewportPageGridOpacityPercentValue As Integer = DefaultViewportGridOpacityPercent
    ''' <summary>
    ''' Scrollbars start visible and scene panning starts off.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ViewportScrollbarsVisibleValue As Boolean = True
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private ViewportScenePanModeValue As Boolean = False
    ''' <summary>
    ''' At construction the WebView is not ready and a document reload is pending. Both values start
    ''' in that state.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private IsWebViewReadyValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private WebViewInitializationTask As Task = Nothing
    ''' <summary>
    ''' Starts True, so a document reload is pending from construction onward.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private PendingDocumentReload As Boolean = True
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private IsInitialFitRunning As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private HookedAnswerSheetPageSurface As OMRPageSurface = Nothing
    ''' <summary>
    ''' Declared as Timer and starts as Nothing, so any call on it before it is assigned throws
    ''' NullReferenceException. Its Tick handler stops it once bubbles exist or after 16 ticks.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TrueFalseBubblePickerRetryTimer As Timer = Nothing
    ''' <summary>
    ''' Counts ticks of the retry timer. Starting from 0, the handler adds 1 before checking, so the
    ''' sixteenth tick brings the count to 16 and stops the timer even when no bubbles are found.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private TrueFalseBubblePickerRetryCount As Integer = 0
    ''' <summary>
    ''' The answer and watermark defaults: answers are shown while designing and hidden when
    ''' printing. The watermark starts off, reading "Answer Key", centered at 42 pt and 18% opacity.
    ''' </summary>
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperShowAnswersInDesignValue As Boolean = True
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperShowAnswersWhenPrintingValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperWatermarkEnabledValue As Boolean = False
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperWatermarkTextValue As String = "Answer Key"
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperWatermarkPlacementValue As QuestionPaperWatermarkPlacement = QuestionPaperWatermarkPlacement.Center
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperWatermarkFontSizePtValue As Decimal = 42D
    <SuppressMessage("Performance", "CA1805", Justification:="Do not modify initialized value")>
    Private QuestionPaperWatermarkOpacityPercentValue As Integer = 18
#End Region

End Class
