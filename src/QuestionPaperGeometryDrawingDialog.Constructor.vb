' Builds the entire geometry drawing dialog in code. The constructor first resets the drawing
' state: the shape and redo lists, tool, line style, colour and zoom. It then assembles a dark
' left sidebar of grid and axes pickers, shape and text tool buttons and a zoom slider, plus a
' canvas that fills the rest and hosts a hidden floating toolbox of line options, plus a bottom
' bar of utility and insert/cancel buttons. Most controls get their starting value before their
' event handler is attached, so start-up values raise no handler. Three update calls run last,
' once every control exists.
Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ' Icon art that is not shipped: each is a blank 1x1 transparent PNG, so the buttons show no
    ' picture.
    Private Const BlankIconBase64 As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAAC0lEQVR4nGNgAAIAAAUAAXpeqz8AAAAASUVORK5CYII="
    ''' <summary>
    ''' Each icon constant points at the same blank string, and each is decoded by its own
    ''' CreateEmbeddedIcon call further down, so giving one constant real art changes only the
    ''' buttons that use that icon.
    ''' </summary>
    Private Const LineIconBase64 As String = BlankIconBase64
    Private Const HorizontalIconBase64 As String = BlankIconBase64
    Private Const VerticalIconBase64 As String = BlankIconBase64
    Private Const UndoIconBase64 As String = BlankIconBase64
    Private Const RedoIconBase64 As String = BlankIconBase64
    Private Const SaveImageIconBase64 As String = BlankIconBase64
    Private Const OpenImageIconBase64 As String = BlankIconBase64
    Private Const FrameIconBase64 As String = BlankIconBase64
    Private Const TextIconBase64 As String = BlankIconBase64
    ''' <summary>
    ''' ReadOnly fields, so they can only be assigned in the constructor below; each button and
    ''' image here is created there exactly once.
    ''' </summary>
    Private ReadOnly ClearButton As Button
    Private ReadOnly SaveImageButton As Button
    Private ReadOnly OpenImageButton As Button
    Private ReadOnly ZoomResetButton As Button
    Private ReadOnly InsertButton As Button
    Private ReadOnly GeometryCancelButton As Button
    Private ReadOnly UndoIcon As Image
    Private ReadOnly RedoIcon As Image
    Private ReadOnly SaveImageIcon As Image
    Private ReadOnly OpenImageIcon As Image
    Private ReadOnly FrameIcon As Image
    Private ReadOnly TextIcon As Image

    Public Sub New()
        ' These lists are created first, ahead of every helper call below, so any of those helpers
        ' can already rely on them existing; the shape list and the redo history both start empty.
        ToolButtons = New List(Of Button)()
        AngleLabelHitTargets = New List(Of AngleAnnotationHitTarget)()
        Shapes = New List(Of GeometryShape)()
        RedoShapes = New List(Of GeometryShape)()
        CurrentToolValue = GeometryTool.Line
        CurrentLineStyleValue = GeometryLineStyle.Solid
        CurrentColorValue = Color.Black
        ' -1 means no control point is selected, since a valid index starts at 0.
        SelectedControlPointIndex = -1
        ' The zoom label text and the slider value built further down use the same
        ' DefaultCanvasZoomPercent constant, so all three start in agreement.
        CanvasZoomPercentValue = DefaultCanvasZoomPercent
        DrawingDataUriValue = String.Empty
        Text = GeometryText("Text", "Geometry Drawing")
        ' CenterParent takes effect when the form is opened with ShowDialog. With no minimize or
        ' maximize box and no taskbar entry, the form behaves as a child dialog of whatever form
        ' opens it.
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ' KeyPreview makes the form's KeyDown, wired to GeometryDialog_KeyDown at the end, fire
        ' before the focused control's own key handlers, so form-level keys work whether the
        ' canvas, a combo or a button has focus.
        KeyPreview = True
        ' ClientSize is the area inside the borders, while MinimumSize is the outer window size,
        ' so the user can shrink the window but never below 420 by 300 including the frame.
        ClientSize = New Size(552, 372)
        MinimumSize = New Size(420, 300)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        BackColor = Color.FromArgb(236, 239, 242)
        DoubleBuffered = True

        ' Fixed 128-pixel left column. With 6 pixels of padding on each side the inner width is
        ' 128 - 12 = 116, which is why the nested panels and zoom controls below are 112 wide.
        ' TopDown without wrapping stacks every row in one column, and with AutoScroll off, rows
        ' that do not fit the height are clipped rather than scrolled.
        Dim toolsSideBar = New FlowLayoutPanel() With {
            .Name = "FlowGeometryDrawingToolsSideBar",
            .Dock = DockStyle.Left,
            .Width = 128,
            .Padding = New Padding(6),
            .Margin = New Padding(0),
            .WrapContents = False,
            .FlowDirection = FlowDirection.TopDown,
            .AutoScroll = False,
            .BackColor = Color.FromArgb(55, 58, 63),
            .RightToLeft = RightToLeft.No
        }

        ' Colour swatch: it has no text and UseVisualStyleBackColor is False, so its BackColor
        ' shows the stroke colour, starting from CurrentColorValue set above.
        ColorButton = New Button() With {
            .Name = "ButtonGeometryStrokeColor",
            .Text = "",
            .AutoSize = False,
            .Size = New Size(52, 26),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = CurrentColorValue,
            .ForeColor = Color.White,
            .Margin = New Padding(0, 3, 0, 0),
            .UseVisualStyleBackColor = False
        }
        ColorButton.FlatAppearance.BorderColor = Color.White
        AddHandler ColorButton.Click, AddressOf ColorButton_Click

        ' Stroke width is a whole number from 1 to 20, starting at 2. Minimum and Maximum are set
        ' before Value, and ValueChanged is attached only afterwards, so the start value raises no
        ' StrokeWidthChanged call.
        StrokeWidthControl = New NumericUpDown() With {
            .Name = "NumericGeometryStrokeWidth",
            .Minimum = 1D,
            .Maximum = 20D,
            .Value = 2D,
            .DecimalPlaces = 0,
            .Width = 52,
            .Height = 26,
            .Margin = New Padding(0, 3, 0, 0)
        }
        StrokeWidthControl.TextAlign = HorizontalAlignment.Center
        AddHandler StrokeWidthControl.ValueChanged, AddressOf StrokeWidthChanged

        LineStyleCombo = New ComboBox() With {
            .Name = "ComboGeometryLineStyle",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 52,
            .Height = 26,
            .Margin = New Padding(0, 3, 0, 0)
        }
        LineStyleCombo.Items.AddRange(New Object() {
            GeometryText("LineStyle.Solid", "Solid"),
            GeometryText("LineStyle.Dashed", "Dashed"),
            GeometryText("LineStyle.Dotted", "Dotted")
        })
        ' Index 0 is Solid, the first item added, matching CurrentLineStyleValue set above.
        ' Selecting it before the handler is attached keeps LineStyleCombo_SelectedIndexChanged
        ' from running during construction.
        LineStyleCombo.SelectedIndex = 0
        AddHandler LineStyleCombo.SelectedIndexChanged, AddressOf LineStyleCombo_SelectedIndexChanged

        ' Undo, Redo and Clear get visible captions. Frame, Save and Open are created with empty
        ' text because they show only an icon and a tooltip once ConfigureActionButton runs on
        ' them further down.
        UndoButton = CreateActionButton(GeometryText("ButtonUndo", "Undo"), "ButtonGeometryUndo")
        RedoButton = CreateActionButton(GeometryText("ButtonRedo", "Redo"), "ButtonGeometryRedo")
        ClearButton = CreateActionButton(GeometryText("ButtonClear", "Clear"), "ButtonGeometryClear")
        FrameButton = CreateActionButton(String.Empty, "ButtonGeometryFrame")
        SaveImageButton = CreateActionButton(String.Empty, "ButtonGeometrySaveImage")
        OpenImageButton = CreateActionButton(String.Empty, "ButtonGeometryOpenImage")
        AddHandler UndoButton.Click, AddressOf UndoButton_Click
        AddHandler RedoButton.Click, AddressOf RedoButton_Click
        AddHandler ClearButton.Click, AddressOf ClearButton_Click
        AddHandler FrameButton.Click, AddressOf FrameButton_Click
        AddHandler SaveImageButton.Click, AddressOf SaveImageButton_Click
        AddHandler OpenImageButton.Click, AddressOf OpenImageButton_Click

        ' An item's position in each of these lists is its SelectedIndex, so reordering items
        ' changes what any index-based reading of these combos gets; new items are safest added at
        ' the end.
        GridColorCombo = CreateCombo(New Object() {
            GeometryText("GridColor.LightGray", "Light gray"),
            GeometryText("GridColor.Gray", "Gray"),
            GeometryText("GridColor.LightBlue", "Light blue"),
            GeometryText("GridColor.Black", "Black"),
            GeometryText("GridColor.Red", "Red")
        })
        GridWidthCombo = CreateCombo(New Object() {
            GeometryText("Width.Thin", "Thin"),
            GeometryText("Width.Medium", "Medium"),
            GeometryText("Width.Thick", "Thick")
        })
        AxesColorCombo = CreateCombo(New Object() {
            GeometryText("AxesColor.Black", "Black"),
            GeometryText("AxesColor.DarkGray", "Dark gray"),
            GeometryText("AxesColor.Blue", "Blue"),
            GeometryText("AxesColor.Red", "Red"),
            GeometryText("AxesColor.Green", "Green")
        })
        AxesWidthCombo = CreateCombo(New Object() {
            GeometryText("Width.Thin", "Thin"),
            GeometryText("Width.Medium", "Medium"),
            GeometryText("Width.Thick", "Thick")
        })
        GridTypeCombo = CreateCombo(New Object() {
            GeometryText("GridType.Off", "Off"),
            GeometryText("GridType.1mm", "1 mm"),
            GeometryText("GridType.2mm", "2 mm"),
            GeometryText("GridType.5mm", "5 mm"),
            GeometryText("GridType.10mm", "10 mm"),
            GeometryText("GridType.1cm", "1 cm")
        })
        AxesModeCombo = CreateCombo(New Object() {
            GeometryText("AxesMode.Off", "Off"),
            GeometryText("AxesMode.Center", "Center"),
            GeometryText("AxesMode.BottomLeft", "Bottom-left"),
            GeometryText("AxesMode.BottomRight", "Bottom-right"),
            GeometryText("AxesMode.TopLeft", "Top-left"),
            GeometryText("AxesMode.TopRight", "Top-right"),
            GeometryText("AxesMode.BottomLeftNumbers", "Bottom-left + numbers"),
            GeometryText("AxesMode.BottomRightNumbers", "Bottom-right + numbers"),
            GeometryText("AxesMode.CenterNumbers", "Center + numbers"),
            GeometryText("AxesMode.HorizontalOnly", "Horizontal only"),
            GeometryText("AxesMode.VerticalOnly", "Vertical only")
        })
        LineCurveCombo = CreateCombo(New Object() {
            GeometryText("Curve.Straight", "Straight"),
            GeometryText("Curve.Smooth", "Smooth"),
            GeometryText("Curve.Sharp", "Sharp")
        })
        HandleStyleCombo = CreateCombo(New Object() {
            GeometryText("Handle.FilledCircle", "Filled circle"),
            GeometryText("Handle.HollowCircle", "Hollow circle"),
            GeometryText("Handle.Square", "Square"),
            GeometryText("Handle.Arrow", "Arrow")
        })
        HeadStyleCombo = CreateCombo(New Object() {
            GeometryText("Head.NoHead", "No head"),
            GeometryText("Head.Arrow", "Arrow"),
            GeometryText("Head.Circle", "Circle"),
            GeometryText("Head.Square", "Square")
        })
        HeadPlacementCombo = CreateCombo(New Object() {
            GeometryText("HeadPlacement.NoHeads", "No heads"),
            GeometryText("HeadPlacement.Start", "Start"),
            GeometryText("HeadPlacement.End", "End"),
            GeometryText("HeadPlacement.Both", "Both")
        })

        AngleAnnotationCheckBox = New CheckBox() With {
            .Name = "CheckBoxGeometryShowAngle",
            .Text = GeometryText("ShowAngle", "Show angle"),
            .AutoSize = False,
            .Width = 88,
            .Height = 26,
            .Margin = New Padding(4, 0, 0, 0),
            .Padding = New Padding(0),
            .Checked = False,
            .UseVisualStyleBackColor = True
        }
        AddHandler AngleAnnotationCheckBox.CheckedChanged, AddressOf AngleAnnotationCheckBox_CheckedChanged

        CircleHorizontalAxisCheckBox = New CheckBox() With {
            .Name = "CheckBoxGeometryCircleHorizontalAxis",
            .Text = GeometryText("HorizontalAxis", "H axis"),
            .AutoSize = False,
            .Width = 66,
            .Height = 26,
            .Margin = New Padding(4, 0, 0, 0),
            .Padding = New Padding(0),
            .Checked = True,
            .UseVisualStyleBackColor = True
        }
        CircleVerticalAxisCheckBox = New CheckBox() With {
            .Name = "CheckBoxGeometryCircleVerticalAxis",
            .Text = GeometryText("VerticalAxis", "V axis"),
            .AutoSize = False,
            .Width = 66,
            .Height = 26,
            .Margin = New Padding(4, 0, 0, 0),
            .Padding = New Padding(0),
            .Checked = True,
            .UseVisualStyleBackColor = True
        }
        AddHandler CircleHorizontalAxisCheckBox.CheckedChanged, AddressOf CircleAxisOptionChanged
        AddHandler CircleVerticalAxisCheckBox.CheckedChanged, AddressOf CircleAxisOptionChanged

        ' Background tints group the combos by subject: bluish for grid, greenish for axes, warm
        ' for grid size and axes layout, and separate tints for the line options, with head style
        ' and head placement sharing one colour.
        GridColorCombo.BackColor = Color.FromArgb(228, 240, 255)
        AxesColorCombo.BackColor = Color.FromArgb(232, 248, 232)
        GridWidthCombo.BackColor = Color.FromArgb(235, 245, 255)
        AxesWidthCombo.BackColor = Color.FromArgb(238, 250, 238)
        GridTypeCombo.BackColor = Color.FromArgb(255, 246, 220)
        AxesModeCombo.BackColor = Color.FromArgb(255, 238, 220)
        LineCurveCombo.BackColor = Color.FromArgb(245, 232, 255)
        HandleStyleCombo.BackColor = Color.FromArgb(235, 232, 255)
        HeadStyleCombo.BackColor = Color.FromArgb(255, 235, 225)
        HeadPlacementCombo.BackColor = Color.FromArgb(255, 235, 225)

        ' All ten combos start with no item chosen. The SelectedIndexChanged handlers of the four
        ' line-option combos are attached only further down, so clearing them here calls none of
        ' those handlers.
        GridColorCombo.SelectedIndex = -1
        GridWidthCombo.SelectedIndex = -1
        AxesColorCombo.SelectedIndex = -1
        AxesWidthCombo.SelectedIndex = -1
        GridTypeCombo.SelectedIndex = -1
        AxesModeCombo.SelectedIndex = -1
        LineCurveCombo.SelectedIndex = -1
        HandleStyleCombo.SelectedIndex = -1
        HeadStyleCombo.SelectedIndex = -1
        HeadPlacementCombo.SelectedIndex = -1

        ' Each AddSidebarRow call pairs a grid combo with its axes counterpart under two captions,
        ' and a separator follows each pair, giving three pairs: colour, line width, then grid
        ' size with axes layout.
        AddSidebarRow(toolsSideBar, GridColorCombo, AxesColorCombo,
                      GeometryText("LabelGridColor", "Grid color"),
                      GeometryText("LabelAxesColor", "Axes color"))
        AddSidebarSeparator(toolsSideBar)
        AddSidebarRow(toolsSideBar, GridWidthCombo, AxesWidthCombo,
                      GeometryText("LabelGridLineWidth", "Grid line width"),
                      GeometryText("LabelAxesLineWidth", "Axes line width"))
        AddSidebarSeparator(toolsSideBar)
        AddSidebarRow(toolsSideBar, GridTypeCombo, AxesModeCombo,
                      GeometryText("LabelGridSize", "Grid size"),
                      GeometryText("LabelAxesLayout", "Axes layout"))
        AddSidebarSeparator(toolsSideBar)
        ' Nine images are decoded from their constants. Only the line, horizontal and vertical
        ' images are scaled to 24 pixels right away for the 40 by 30 line tool button. The rest
        ' are handed to their buttons later, with the text icon scaled to the same 24.
        LineIcon = CreateEmbeddedIcon(LineIconBase64)
        HorizontalIcon = CreateEmbeddedIcon(HorizontalIconBase64)
        VerticalIcon = CreateEmbeddedIcon(VerticalIconBase64)
        UndoIcon = CreateEmbeddedIcon(UndoIconBase64)
        RedoIcon = CreateEmbeddedIcon(RedoIconBase64)
        SaveImageIcon = CreateEmbeddedIcon(SaveImageIconBase64)
        OpenImageIcon = CreateEmbeddedIcon(OpenImageIconBase64)
        FrameIcon = CreateEmbeddedIcon(FrameIconBase64)
        TextIcon = CreateEmbeddedIcon(TextIconBase64)
        LineIconDisplay = ScaleIconForButton(LineIcon, 24)
        HorizontalIconDisplay = ScaleIconForButton(HorizontalIcon, 24)
        VerticalIconDisplay = ScaleIconForButton(VerticalIcon, 24)
        ' The line button's caption is cleared and its image applied so it shows only the icon;
        ' the AccessibleName stands in for the missing caption for screen readers.
        LineToolButton = AddToolButton(toolsSideBar, String.Empty, GeometryTool.Line)
        LineToolButton.Image = LineIconDisplay
        LineToolButton.ImageAlign = ContentAlignment.MiddleCenter
        LineToolButton.Text = String.Empty
        LineToolButton.Size = New Size(40, 30)
        LineToolButton.Margin = New Padding(0, 0, 0, 4)
        LineToolButton.AccessibleName = GeometryText("Tool.Line", "Line")

        Dim primitivePanel = New FlowLayoutPanel() With {
            .Name = "FlowGeometryShapeTools",
            .Width = 112,
            .Height = 68,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 0, 0, 4),
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }
        ' AddToolButton was given the sidebar, so the line button is taken back out and put first
        ' in primitivePanel. It then shares a wrapping grid with the five shape buttons: 40 plus
        ' five 32-wide buttons cannot fit one 112-wide row, so WrapContents moves the rest onto
        ' further rows.
        toolsSideBar.Controls.Remove(LineToolButton)
        primitivePanel.Controls.Add(LineToolButton)
        Dim rectangleButton = AddToolButton(primitivePanel, String.Empty, GeometryTool.RectangleShape)
        Dim triangleButton = AddToolButton(primitivePanel, String.Empty, GeometryTool.Triangle)
        Dim squareButton = AddToolButton(primitivePanel, String.Empty, GeometryTool.Square)
        Dim circleButton = AddToolButton(primitivePanel, String.Empty, GeometryTool.Circle)
        Dim diamondButton = AddToolButton(primitivePanel, String.Empty, GeometryTool.Diamond)
        For Each primitiveButton As Button In New Button() {
            rectangleButton, triangleButton, squareButton, circleButton, diamondButton
        }
            ' The shape tools share a 32 by 30 size, narrower than the 40-wide line button, and
            ' show only their centred icon.
            primitiveButton.Size = New Size(32, 30)
            primitiveButton.Text = String.Empty
            primitiveButton.ImageAlign = ContentAlignment.MiddleCenter
        Next
        rectangleButton.Image = LoadShapeToolIcon(GeometryTool.RectangleShape)
        triangleButton.Image = LoadShapeToolIcon(GeometryTool.Triangle)
        squareButton.Image = LoadShapeToolIcon(GeometryTool.Square)
        circleButton.Image = LoadShapeToolIcon(GeometryTool.Circle)
        diamondButton.Image = LoadShapeToolIcon(GeometryTool.Diamond)
        ' One ToolTip serves all five shape buttons and the text tool button, giving them the
        ' names their empty captions lack; the line button has only an AccessibleName instead.
        Dim primitiveButtonToolTip = New ToolTip()
        primitiveButtonToolTip.SetToolTip(rectangleButton, GeometryText("Tool.Rectangle", "Rectangle"))
        primitiveButtonToolTip.SetToolTip(triangleButton, GeometryText("Tool.Triangle", "Triangle"))
        primitiveButtonToolTip.SetToolTip(squareButton, GeometryText("Tool.Square", "Square"))
        primitiveButtonToolTip.SetToolTip(circleButton, GeometryText("Tool.Circle", "Circle"))
        primitiveButtonToolTip.SetToolTip(diamondButton, GeometryText("Tool.Diamond", "Diamond"))
        toolsSideBar.Controls.Add(primitivePanel)

        ' A separate one-row panel puts the text tool on its own line under the shape grid, at the
        ' same 112-pixel width.
        Dim textToolPanel = New FlowLayoutPanel() With {
            .Name = "FlowGeometryTextTool",
            .Width = 112,
            .Height = 30,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 0, 0, 4),
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }
        Dim textToolButton = AddToolButton(textToolPanel, String.Empty, GeometryTool.Text)
        textToolButton.Size = New Size(32, 30)
        textToolButton.Text = String.Empty
        textToolButton.Image = ScaleIconForButton(TextIcon, 24)
        textToolButton.ImageAlign = ContentAlignment.MiddleCenter
        textToolButton.AccessibleName = GeometryText("Tool.Text", "Text")
        primitiveButtonToolTip.SetToolTip(textToolButton, GeometryText("Tool.Text", "Text"))
        toolsSideBar.Controls.Add(textToolPanel)

        ' The zoom column stacks label, slider and reset button top to bottom, each 112 wide. With
        ' margins they use 20 + 36 + 3 + 26 = 85 of the panel's 120 pixels.
        Dim zoomPanel = New FlowLayoutPanel() With {
            .Name = "FlowGeometryZoom",
            .Width = 112,
            .Height = 120,
            .Margin = New Padding(0, 8, 0, 0),
            .Padding = New Padding(0),
            .WrapContents = False,
            .FlowDirection = FlowDirection.TopDown,
            .BackColor = Color.Transparent
        }
        ' The localized format string receives the zoom number as {0}; no percent sign is added
        ' here.
        ZoomValueLabel = New Label() With {
            .Name = "LabelGeometryZoomValue",
            .Text = String.Format(GeometryText("ZoomLabel", "Drawing area: {0}"), DefaultCanvasZoomPercent),
            .AutoSize = False,
            .Width = 112,
            .Height = 20,
            .ForeColor = Color.WhiteSmoke,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0)
        }
        ' Minimum and Maximum are set before Value because a TrackBar starts with a range of 0 to
        ' 10 and rejects a Value outside its current range. Ticks fall every 50, the arrow keys
        ' move 10, and Page Up/Down moves 25.
        ZoomTrackBar = New TrackBar() With {
            .Name = "TrackBarGeometryZoom",
            .Minimum = MinimumCanvasZoomPercent,
            .Maximum = MaximumCanvasZoomPercent,
            .Value = DefaultCanvasZoomPercent,
            .TickFrequency = 50,
            .SmallChange = 10,
            .LargeChange = 25,
            .AutoSize = False,
            .Width = 112,
            .Height = 36,
            .TickStyle = TickStyle.BottomRight,
            .RightToLeft = RightToLeft.No,
            .Margin = New Padding(0)
        }
        ZoomResetButton = New Button() With {
            .Name = "ButtonGeometryZoomReset",
            .Text = "100%",
            .AutoSize = False,
            .Width = 112,
            .Height = 26,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(73, 76, 81),
            .ForeColor = Color.WhiteSmoke,
            .UseVisualStyleBackColor = False,
            .Margin = New Padding(0, 3, 0, 0)
        }
        ZoomResetButton.FlatAppearance.BorderColor = Color.FromArgb(105, 108, 112)
        ' Both zoom handlers are attached after the slider already holds the default, so
        ' ZoomTrackBar_ValueChanged does not run during construction.
        AddHandler ZoomTrackBar.ValueChanged, AddressOf ZoomTrackBar_ValueChanged
        AddHandler ZoomResetButton.Click, AddressOf ZoomResetButton_Click
        zoomPanel.Controls.Add(ZoomValueLabel)
        zoomPanel.Controls.Add(ZoomTrackBar)
        zoomPanel.Controls.Add(ZoomResetButton)
        toolsSideBar.Controls.Add(zoomPanel)

        ' TabStop lets the canvas take focus so its own KeyDown and KeyUp handlers receive keys,
        ' while the form's preview handler still sees them first.
        DrawingCanvas = New BufferedDrawingPanel() With {
            .Name = "PanelGeometryDrawingCanvas",
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(220, 223, 227),
            .BorderStyle = BorderStyle.FixedSingle,
            .Margin = New Padding(8),
            .Cursor = Cursors.Cross,
            .TabStop = True
        }
        AddHandler DrawingCanvas.Paint, AddressOf DrawingCanvas_Paint
        AddHandler DrawingCanvas.MouseDown, AddressOf DrawingCanvas_MouseDown
        AddHandler DrawingCanvas.MouseMove, AddressOf DrawingCanvas_MouseMove
        AddHandler DrawingCanvas.MouseUp, AddressOf DrawingCanvas_MouseUp
        AddHandler DrawingCanvas.KeyDown, AddressOf DrawingCanvas_KeyDown
        AddHandler DrawingCanvas.KeyUp, AddressOf DrawingCanvas_KeyUp

        ' The toolbox is created hidden at 500 by 42 and added to the canvas's own controls, so it
        ' is positioned in canvas coordinates and floats over the drawing rather than taking
        ' layout space. With AutoSize off, the fixed size holds whatever it contains.
        FloatingLineToolbox = New FlowLayoutPanel() With {
            .Name = "FloatingLineToolbox",
            .AutoSize = False,
            .Size = New Size(500, 42),
            .Padding = New Padding(6),
            .Margin = New Padding(0),
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.FromArgb(245, 248, 252),
            .BorderStyle = BorderStyle.FixedSingle,
            .Visible = False
        }
        DrawingCanvas.Controls.Add(FloatingLineToolbox)
        ' AddLinePropertyRow runs before the combos are added, so anything it places comes first
        ' in the left-to-right flow. After it come curve, handle, head, placement and the angle
        ' check box, in that order.
        AddLinePropertyRow(FloatingLineToolbox)
        ' A 4-pixel left margin spaces each combo from its neighbour in the flow.
        LineCurveCombo.Margin = New Padding(4, 0, 0, 0)
        HandleStyleCombo.Margin = New Padding(4, 0, 0, 0)
        HeadStyleCombo.Margin = New Padding(4, 0, 0, 0)
        HeadPlacementCombo.Margin = New Padding(4, 0, 0, 0)
        FloatingLineToolbox.Controls.Add(LineCurveCombo)
        FloatingLineToolbox.Controls.Add(HandleStyleCombo)
        FloatingLineToolbox.Controls.Add(HeadStyleCombo)
        FloatingLineToolbox.Controls.Add(HeadPlacementCombo)
        FloatingLineToolbox.Controls.Add(AngleAnnotationCheckBox)
        ' A second ToolTip holds the line option texts, and the two circle axis check boxes get
        ' their tooltips here too.
        Dim lineOptionsToolTip = New ToolTip()
        lineOptionsToolTip.SetToolTip(LineCurveCombo, GeometryText("ToolTipSelectedLineCurve", "Selected line curve"))
        lineOptionsToolTip.SetToolTip(HandleStyleCombo, GeometryText("ToolTipHandleStyle", "Line or circle handle shape"))
        lineOptionsToolTip.SetToolTip(HeadStyleCombo, GeometryText("ToolTipHeadStyle", "Line head type"))
        lineOptionsToolTip.SetToolTip(HeadPlacementCombo, GeometryText("ToolTipHeadPlacement", "Line head placement"))
        lineOptionsToolTip.SetToolTip(AngleAnnotationCheckBox, GeometryText("ToolTipShowAngle", "Show the angle and its degree value"))
        lineOptionsToolTip.SetToolTip(CircleHorizontalAxisCheckBox, GeometryText("ToolTipHorizontalAxis", "Show the circle horizontal axis"))
        lineOptionsToolTip.SetToolTip(CircleVerticalAxisCheckBox, GeometryText("ToolTipVerticalAxis", "Show the circle vertical axis"))
        ' These handlers are attached only now, after the selections were cleared to -1 above.
        AddHandler LineCurveCombo.SelectedIndexChanged, AddressOf LineCurveOptionChanged
        AddHandler HandleStyleCombo.SelectedIndexChanged, AddressOf HandleStyleOptionChanged
        AddHandler HeadStyleCombo.SelectedIndexChanged, AddressOf HeadStyleOptionChanged
        AddHandler HeadPlacementCombo.SelectedIndexChanged, AddressOf HeadPlacementOptionChanged

        ' A RightToLeft flow puts the first added control at the right edge. Insert ends up
        ' rightmost, Cancel to its left, then the utility group.
        Dim actionsPanel = New FlowLayoutPanel() With {
            .Name = "FlowGeometryDrawingActions",
            .Dock = DockStyle.Bottom,
            .Height = 48,
            .Padding = New Padding(6),
            .Margin = New Padding(0),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .BackColor = Color.FromArgb(236, 239, 242)
        }
        ConfigureActionButton(UndoButton, UndoIcon, GeometryText("ToolTipUndo", "Undo the last shape"))
        ConfigureActionButton(RedoButton, RedoIcon, GeometryText("ToolTipRedo", "Redo the last undone shape"))
        ConfigureActionButton(FrameButton, FrameIcon, GeometryText("ToolTipFrame", "Add or remove a frame around the complete drawing area"))
        ConfigureActionButton(SaveImageButton, SaveImageIcon, GeometryText("ToolTipSaveImage", "Save the complete drawing area as an image"))
        ConfigureActionButton(OpenImageButton, OpenImageIcon, GeometryText("ToolTipOpenImage", "Open an image as a drawing background"))
        ' Inside the right-to-left bar this group switches back to left-to-right, so Undo, Redo,
        ' Frame, Save and Open keep their reading order.
        Dim rightUtilityPanel = New FlowLayoutPanel() With {
            .Name = "FlowGeometryUtilityActions",
            .AutoSize = False,
            .Width = 180,
            .Height = 36,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 0, 6, 0),
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .BackColor = Color.Transparent,
            .RightToLeft = RightToLeft.No
        }
        rightUtilityPanel.Controls.Add(UndoButton)
        rightUtilityPanel.Controls.Add(RedoButton)
        rightUtilityPanel.Controls.Add(FrameButton)
        rightUtilityPanel.Controls.Add(SaveImageButton)
        rightUtilityPanel.Controls.Add(OpenImageButton)
        ' No DialogResult, AcceptButton or CancelButton is set in this constructor, so Enter and
        ' Esc get no automatic meaning from it; Insert and Cancel act only through their click
        ' handlers.
        InsertButton = New Button() With {
            .Name = "ButtonGeometryInsert",
            .Text = GeometryText("ButtonInsert", "Insert to page"),
            .AutoSize = False,
            .Size = New Size(125, 32),
            .BackColor = Color.FromArgb(24, 137, 184),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False,
            .Margin = New Padding(3, 0, 0, 0)
        }
        InsertButton.FlatAppearance.BorderColor = Color.FromArgb(12, 91, 125)
        AddHandler InsertButton.Click, AddressOf InsertButton_Click
        ' Form already has a CancelButton property, which a field with that name would shadow.
        GeometryCancelButton = New Button() With {
            .Name = "ButtonGeometryCancel",
            .Text = GeometryText("ButtonCancel", "Cancel"),
            .AutoSize = False,
            .Size = New Size(80, 32),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .Margin = New Padding(3, 0, 0, 0)
        }
        AddHandler GeometryCancelButton.Click, AddressOf CancelButton_Click
        actionsPanel.Controls.Add(InsertButton)
        actionsPanel.Controls.Add(GeometryCancelButton)
        actionsPanel.Controls.Add(rightUtilityPanel)

        ' Docking lays out controls in reverse order of addition. The sidebar, added last, takes
        ' the full left height first, and the action bar then takes the bottom of the remaining
        ' width. The Fill canvas, added first, gets whatever space is left.
        Controls.Add(DrawingCanvas)
        Controls.Add(actionsPanel)
        Controls.Add(toolsSideBar)
        AddHandler Shown, AddressOf GeometryDialog_Shown
        AddHandler KeyDown, AddressOf GeometryDialog_KeyDown
        ' These calls run after every control and handler exists, to bring the buttons in line
        ' with the defaults set at the top. With both shape lists still empty,
        ' UpdateUndoRedoButtons starts from an empty history.
        UpdateToolButtons()
        UpdateLineToolImage()
        UpdateUndoRedoButtons()
    End Sub

End Class
