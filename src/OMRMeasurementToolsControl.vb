' Builds a small dark-themed WinForms panel where the user arms one interactive measurement mode,
' toggles the page center lines, chooses how measurements are labelled and in which color, and
' asks for overlays to be cleared. The panel keeps only these selections. The host reads
' ActiveMode, DisplayMode, MeasurementColor and the center-line properties whenever
' SettingsChanged fires, and Clear Last and Clear All only raise request events. The constructor
' builds the table layout, places and styles the child controls, fills both combos, attaches
' handlers, paints the mode buttons and then applies translated text. Two nested option classes
' hold each combo entry's fixed key name, shown label and value.
Option Strict On
Option Explicit On

''' <summary>
''' Compact measurement toolbox for the OMR Sheet Designer.
''' </summary>
Partial Public NotInheritable Class OMRMeasurementToolsControl
    Inherits UserControl

    ''' <summary>
    ''' Raised whenever a visual setting changes and the editor canvas must be refreshed.
    ''' </summary>
    Public Event SettingsChanged As EventHandler

    ''' <summary>
    ''' Raised when the 'Clear Last' button is pressed.
    ''' </summary>
    Public Event ClearLastRequested As EventHandler

    ''' <summary>
    ''' Raised when the 'Clear All' button is pressed.
    ''' </summary>
    Public Event ClearAllRequested As EventHandler

    ''' <summary>
    ''' Holds the single armed mode, where None means no tool is armed. Only ToggleMode and
    ''' DeactivateInteractiveMode change it. Each change is followed by UpdateModeButtons and a
    ''' SettingsChanged event, so the button colors and the host stay in step.
    ''' </summary>
    Private _mode As OMRMeasurementToolMode = OMRMeasurementToolMode.None

    ''' <summary>
    ''' Dark palette. PanelBackColor is shared by the panel, its layout and the check boxes so they
    ''' blend together. ButtonActiveColor marks the armed mode button and ButtonBackColor every
    ''' other mode button.
    ''' </summary>
    Private Shared ReadOnly PanelBackColor As Color = Color.FromArgb(47, 47, 47)
    Private Shared ReadOnly ButtonBackColor As Color = Color.FromArgb(66, 68, 73)
    Private Shared ReadOnly ButtonActiveColor As Color = Color.FromArgb(68, 112, 145)
    Private Shared ReadOnly MainTextColor As Color = Color.FromArgb(238, 238, 238)

    ''' <summary>
    ''' Initializes the measurement toolbox, layout, and event wiring.
    ''' </summary>
    Public Sub New()
        Name = "OMRMeasurementToolsControl"
        BackColor = PanelBackColor
        ForeColor = MainTextColor
        Margin = New Padding(0)
        Padding = New Padding(8)
        TabStop = False
        MinimumSize = New Size(214, 224)
        Size = New Size(224, 234)

        ' The order matters. ConfigureLayout defines the cells that ConfigureControls fills. Both
        ' combos are filled and given their default selection before WireEvents, so those
        ' SelectedIndex assignments raise no SettingsChanged during construction.
        ' ApplyLocalizedLanguage runs last because it walks the combo items that the Populate
        ' calls create.
        ConfigureLayout()
        ConfigureControls()
        PopulateDisplayModes()
        PopulateColors()
        WireEvents()
        ' Paints the four mode buttons for the starting None mode, which leaves each of them in
        ' ButtonBackColor.
        UpdateModeButtons()
        ApplyLocalizedLanguage()
    End Sub

    ''' <summary>
    ''' Applies the active OMR Sheet Designer UI language to the measurement tools panel.
    ''' </summary>
    Public Sub ApplyLocalizedLanguage()
        ' Returns early once the panel is disposed, leaving every child control untouched.
        If IsDisposed Then
            Exit Sub
        End If

        ' Each OMRLanguageBridge.T call passes a resource key and the same English text that
        ' ConfigureControls sets at construction. Changing a default label or tooltip therefore
        ' has to be done in both places to stay consistent.
        LabelTitle.Text = OMRLanguageBridge.T("MeasurementTools.LabelTitle", "Measurement Tools")

        ' The mode buttons and the center check boxes go through helpers that read the caption and
        ' the tooltip from separate keys; the tooltip key adds a ToolTip segment after the
        ' MeasurementTools prefix.
        ApplyLocalizedModeButton(ButtonDistance,
                                 "MeasurementTools.ButtonDistance",
                                 "MeasurementTools.ToolTip.ButtonDistance",
                                 "Distance",
                                 "Measure between two points. First click sets the start; second click completes the measurement.")

        ApplyLocalizedModeButton(ButtonReferencePoint,
                                 "MeasurementTools.ButtonReferencePoint",
                                 "MeasurementTools.ToolTip.ButtonReferencePoint",
                                 "Point",
                                 "Place a reference point and show its X/Y location from the page edges.")

        ApplyLocalizedModeButton(ButtonHorizontalSymmetry,
                                 "MeasurementTools.ButtonHorizontalSymmetry",
                                 "MeasurementTools.ToolTip.ButtonHorizontalSymmetry",
                                 "H Symmetry",
                                 "Create two vertical guides at equal horizontal distances from the page center.")

        ApplyLocalizedModeButton(ButtonVerticalSymmetry,
                                 "MeasurementTools.ButtonVerticalSymmetry",
                                 "MeasurementTools.ToolTip.ButtonVerticalSymmetry",
                                 "V Symmetry",
                                 "Create two horizontal guides at equal vertical distances from the page center.")

        ApplyLocalizedCheckBox(CheckBoxHorizontalCenter,
                               "MeasurementTools.CheckBoxHorizontalCenter",
                               "MeasurementTools.ToolTip.CheckBoxHorizontalCenter",
                               "H Center",
                               "Show or hide the horizontal center line of the A4 page.")

        ApplyLocalizedCheckBox(CheckBoxVerticalCenter,
                               "MeasurementTools.CheckBoxVerticalCenter",
                               "MeasurementTools.ToolTip.CheckBoxVerticalCenter",
                               "V Center",
                               "Show or hide the vertical center line of the A4 page.")

        LabelDisplayMode.Text = OMRLanguageBridge.T("MeasurementTools.LabelDisplayMode", "Display")
        LabelMeasurementColor.Text = OMRLanguageBridge.T("MeasurementTools.LabelMeasurementColor", "Color")

        ButtonClearLast.Text = OMRLanguageBridge.T("MeasurementTools.ButtonClearLast", "Clear Last")
        ToolTipMain.SetToolTip(ButtonClearLast,
                               OMRLanguageBridge.T("MeasurementTools.ToolTip.ButtonClearLast",
                                                   "Remove the most recently created measurement overlay."))

        ButtonClearAll.Text = OMRLanguageBridge.T("MeasurementTools.ButtonClearAll", "Clear All")
        ToolTipMain.SetToolTip(ButtonClearAll,
                               OMRLanguageBridge.T("MeasurementTools.ToolTip.ButtonClearAll",
                                                   "Remove all measurement lines, points, and symmetry guides."))

        ' Item keys are built from the untranslated Name, never from DisplayName, so repeated
        ' language changes keep finding the same key. For example, the "mm + %" entry looks up
        ' "MeasurementTools.DisplayMode.mm + %" and passes "mm + %" as the fallback.
        For Each OptionObject As Object In ComboBoxDisplayMode.Items
            Dim DisplayOption As MeasurementDisplayOption = TryCast(OptionObject, MeasurementDisplayOption)

            If DisplayOption IsNot Nothing Then
                DisplayOption.DisplayName =
                    OMRLanguageBridge.T("MeasurementTools.DisplayMode." & DisplayOption.Name,
                                        DisplayOption.Name)
            End If
        Next

        ' Colors use the same scheme; for example, the Magenta entry looks up
        ' "MeasurementTools.Color.Magenta". The owner-drawn color combo reads DisplayName each
        ' time it paints, so invalidating it is enough to show the new names.
        For Each OptionObject As Object In ComboBoxMeasurementColor.Items
            Dim ColorOption As MeasurementColorOption = TryCast(OptionObject, MeasurementColorOption)

            If ColorOption IsNot Nothing Then
                ColorOption.DisplayName =
                    OMRLanguageBridge.T("MeasurementTools.Color." & ColorOption.Name,
                                        ColorOption.Name)
            End If
        Next

        ' Renaming an item gives the combo no change notice. The display-mode combo keeps its own
        ' copy of each item text, so its items are set again; both combos are then repainted to
        ' show the new DisplayName.
        For ItemIndex As Integer = 0 To ComboBoxDisplayMode.Items.Count - 1
            ComboBoxDisplayMode.Items(ItemIndex) = ComboBoxDisplayMode.Items(ItemIndex)
        Next

        ComboBoxDisplayMode.Invalidate()
        ComboBoxMeasurementColor.Invalidate()
    End Sub

    ''' <summary>
    ''' Used for the four mode buttons. It sets the caption from textKey and the tooltip from
    ''' toolTipKey, each with its own English fallback.
    ''' </summary>
    Private Sub ApplyLocalizedModeButton(button As Button,
                                         textKey As String,
                                         toolTipKey As String,
                                         fallbackText As String,
                                         fallbackToolTip As String)

        button.Text = OMRLanguageBridge.T(textKey, fallbackText)
        ToolTipMain.SetToolTip(button,
                               OMRLanguageBridge.T(toolTipKey,
                                                   fallbackToolTip))
    End Sub

    ''' <summary>
    ''' Check-box counterpart of ApplyLocalizedModeButton, with the same key and fallback pairing.
    ''' </summary>
    Private Sub ApplyLocalizedCheckBox(checkBox As CheckBox,
                                       textKey As String,
                                       toolTipKey As String,
                                       fallbackText As String,
                                       fallbackToolTip As String)

        checkBox.Text = OMRLanguageBridge.T(textKey, fallbackText)
        ToolTipMain.SetToolTip(checkBox,
                               OMRLanguageBridge.T(toolTipKey,
                                                   fallbackToolTip))
    End Sub

    ''' <summary>
    ''' Gets the currently active interactive measurement mode.
    ''' </summary>
    Public ReadOnly Property ActiveMode As OMRMeasurementToolMode
        Get
            ' Reflects the last ToggleMode or DeactivateInteractiveMode call; at most one mode is
            ' armed at a time.
            Return _mode
        End Get
    End Property

    ''' <summary>
    ''' Deactivates the currently active measurement mode.
    ''' </summary>
    Public Function DeactivateInteractiveMode() As Boolean
        ' Returns False and raises nothing when no mode is armed, so a caller can tell whether the
        ' call actually disarmed a tool and can skip a needless refresh.
        If _mode = OMRMeasurementToolMode.None Then
            Return False
        End If

        _mode = OMRMeasurementToolMode.None
        UpdateModeButtons()
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Gets whether the horizontal center line is visible.
    ''' </summary>
    Public ReadOnly Property ShowHorizontalCenter As Boolean
        Get
            Return CheckBoxHorizontalCenter.Checked
        End Get
    End Property

    ''' <summary>
    ''' Gets whether the vertical center line is visible.
    ''' </summary>
    Public ReadOnly Property ShowVerticalCenter As Boolean
        Get
            Return CheckBoxVerticalCenter.Checked
        End Get
    End Property

    ''' <summary>
    ''' Gets the selected measurement display mode.
    ''' </summary>
    Public ReadOnly Property DisplayMode As OMRMeasurementDisplayMode
        Get
            ' With no selection this returns Both, the same mode that PopulateDisplayModes selects
            ' at index 2, so the fallback matches the normal default.
            If ComboBoxDisplayMode.SelectedItem Is Nothing Then
                Return OMRMeasurementDisplayMode.Both
            End If

            ' The cast assumes every item is a MeasurementDisplayOption. This holds because
            ' PopulateDisplayModes adds only that type; an item of any other type would make this
            ' throw InvalidCastException.
            Return CType(ComboBoxDisplayMode.SelectedItem, MeasurementDisplayOption).Value
        End Get
    End Property

    ''' <summary>
    ''' Gets the selected measurement overlay color.
    ''' </summary>
    Public ReadOnly Property MeasurementColor As Color
        Get
            If ComboBoxMeasurementColor.SelectedItem Is Nothing Then
                ' This fallback is the same ARGB value as the Blue entry that PopulateColors adds
                ' first and selects, so an empty selection draws in the default color.
                Return Color.FromArgb(47, 136, 229)
            End If

            ' The cast holds because PopulateColors adds only MeasurementColorOption items.
            Return CType(ComboBoxMeasurementColor.SelectedItem, MeasurementColorOption).Value
        End Get
    End Property

    ''' <summary>
    ''' Gets whether persistent measurement guides are currently visible.
    ''' </summary>
    Public ReadOnly Property HasAnyPersistentOverlay As Boolean
        Get
            ' Counts only the two center-line check boxes. Measurements, reference points,
            ' symmetry guides and ActiveMode are not taken into account.
            Return ShowHorizontalCenter OrElse ShowVerticalCenter
        End Get
    End Property

    Private Sub ConfigureLayout()
        RootLayout.Name = "TableLayoutMeasurementTools"
        RootLayout.Dock = DockStyle.Fill
        RootLayout.BackColor = PanelBackColor
        RootLayout.Margin = New Padding(0)
        RootLayout.Padding = New Padding(0)
        ' Two equal columns and seven rows, from top to bottom: title, distance/point buttons,
        ' center check boxes, symmetry buttons, display caption and combo, color caption and
        ' combo, and finally the clear buttons.
        RootLayout.ColumnCount = 2
        RootLayout.RowCount = 7
        RootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        RootLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 31.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 31.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 31.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        ' The fixed rows total 30 + 3 × 31 + 2 × 34 = 191 px, and this last row takes the rest. At
        ' the default 234 px height less 8 px padding top and bottom, that leaves 218 − 191 = 27
        ' px; at the 224 px minimum height it leaves 17 px.
        RootLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Controls.Add(RootLayout)
    End Sub

    Private Sub ConfigureControls()
        LabelTitle.Name = "LabelMeasurementToolsTitle"
        LabelTitle.Text = "Measurement Tools"
        LabelTitle.Dock = DockStyle.Fill
        LabelTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        LabelTitle.ForeColor = MainTextColor
        LabelTitle.Margin = New Padding(2, 0, 0, 2)
        ' Cells are addressed explicitly as (column, row), so the order of the Add calls below
        ' does not decide placement. The title spans both columns.
        RootLayout.Controls.Add(LabelTitle, 0, 0)
        RootLayout.SetColumnSpan(LabelTitle, 2)

        ConfigureModeButton(ButtonDistance, "Distance", "Measure between two points. First click sets the start; second click completes the measurement.")
        ConfigureModeButton(ButtonReferencePoint, "Point", "Place a reference point and show its X/Y location from the page edges.")
        ConfigureModeButton(ButtonHorizontalSymmetry, "H Symmetry", "Create two vertical guides at equal horizontal distances from the page center.")
        ConfigureModeButton(ButtonVerticalSymmetry, "V Symmetry", "Create two horizontal guides at equal vertical distances from the page center.")
        ' The symmetry buttons are styled here together with the other mode buttons, but they are
        ' placed in row 3, below the center check boxes.
        RootLayout.Controls.Add(ButtonDistance, 0, 1)
        RootLayout.Controls.Add(ButtonReferencePoint, 1, 1)

        ConfigureCenterCheckBox(CheckBoxHorizontalCenter, "H Center", "Show or hide the horizontal center line of the A4 page.")
        ConfigureCenterCheckBox(CheckBoxVerticalCenter, "V Center", "Show or hide the vertical center line of the A4 page.")
        RootLayout.Controls.Add(CheckBoxHorizontalCenter, 0, 2)
        RootLayout.Controls.Add(CheckBoxVerticalCenter, 1, 2)

        RootLayout.Controls.Add(ButtonHorizontalSymmetry, 0, 3)
        RootLayout.Controls.Add(ButtonVerticalSymmetry, 1, 3)

        ConfigureCaptionLabel(LabelDisplayMode, "Display")
        RootLayout.Controls.Add(LabelDisplayMode, 0, 4)

        ' The display combo keeps default drawing and shows each item's ToString, unlike the
        ' owner-drawn color combo below.
        ComboBoxDisplayMode.Name = "ComboBoxMeasurementDisplayMode"
        ComboBoxDisplayMode.Dock = DockStyle.Fill
        ' DropDownList limits the value to the listed items, so SelectedItem is either an option
        ' object or Nothing; these are the two cases that DisplayMode handles.
        ComboBoxDisplayMode.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxDisplayMode.Margin = New Padding(3, 3, 1, 3)
        ComboBoxDisplayMode.Font = New Font("Segoe UI", 8.5F)
        RootLayout.Controls.Add(ComboBoxDisplayMode, 1, 4)

        ConfigureCaptionLabel(LabelMeasurementColor, "Color")
        RootLayout.Controls.Add(LabelMeasurementColor, 0, 5)

        ComboBoxMeasurementColor.Name = "ComboBoxMeasurementColor"
        ComboBoxMeasurementColor.Dock = DockStyle.Fill
        ComboBoxMeasurementColor.DropDownStyle = ComboBoxStyle.DropDownList
        ' Owner drawing with a fixed 20 px item height lets ComboBoxMeasurementColor_DrawItem
        ' paint a color swatch beside each name.
        ComboBoxMeasurementColor.DrawMode = DrawMode.OwnerDrawFixed
        ComboBoxMeasurementColor.ItemHeight = 20
        ComboBoxMeasurementColor.Margin = New Padding(3, 3, 1, 3)
        ComboBoxMeasurementColor.Font = New Font("Segoe UI", 8.5F)
        RootLayout.Controls.Add(ComboBoxMeasurementColor, 1, 5)

        ConfigureActionButton(ButtonClearLast, "Clear Last", "Remove the most recently created measurement overlay.")
        ConfigureActionButton(ButtonClearAll, "Clear All", "Remove all measurement lines, points, and symmetry guides.")
        RootLayout.Controls.Add(ButtonClearLast, 0, 6)
        RootLayout.Controls.Add(ButtonClearAll, 1, 6)
    End Sub

    ''' <summary>
    ''' Mode buttons fill their cell and start in the inactive color. UpdateModeButtons later
    ''' changes only BackColor, leaving the border and font as set here.
    ''' </summary>
    Private Sub ConfigureModeButton(button As Button, textValue As String, toolTipText As String)
        button.Text = textValue
        button.Dock = DockStyle.Fill
        button.Margin = New Padding(1, 2, 2, 2)
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderColor = Color.FromArgb(92, 94, 100)
        button.FlatAppearance.BorderSize = 1
        button.BackColor = ButtonBackColor
        button.ForeColor = MainTextColor
        button.Font = New Font("Segoe UI", 8.0F, FontStyle.Regular)
        button.TabStop = False
        ' This English tooltip is replaced by ApplyLocalizedLanguage at the end of construction.
        ToolTipMain.SetToolTip(button, toolTipText)
    End Sub

    Private Sub ConfigureCenterCheckBox(checkBox As CheckBox, textValue As String, toolTipText As String)
        checkBox.Text = textValue
        checkBox.Dock = DockStyle.Fill
        checkBox.Margin = New Padding(3, 2, 2, 2)
        checkBox.ForeColor = MainTextColor
        checkBox.BackColor = PanelBackColor
        checkBox.Font = New Font("Segoe UI", 8.0F)
        checkBox.TabStop = False
        ToolTipMain.SetToolTip(checkBox, toolTipText)
    End Sub

    Private Sub ConfigureCaptionLabel(label As Label, textValue As String)
        label.Text = textValue
        label.Dock = DockStyle.Fill
        label.TextAlign = ContentAlignment.MiddleLeft
        label.ForeColor = Color.FromArgb(205, 205, 205)
        label.Font = New Font("Segoe UI", 8.0F)
        label.Margin = New Padding(3, 0, 2, 0)
    End Sub

    Private Sub ConfigureActionButton(button As Button, textValue As String, toolTipText As String)
        button.Text = textValue
        ' Anchored to bottom, left and right instead of docked. Each clear button keeps its 25 px
        ' height, stretches across its column and stays at the bottom of the flexible last row as
        ' the panel grows.
        button.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        button.Height = 25
        button.Margin = New Padding(1, 5, 2, 0)
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderColor = Color.FromArgb(92, 94, 100)
        button.BackColor = Color.FromArgb(57, 59, 64)
        button.ForeColor = MainTextColor
        button.Font = New Font("Segoe UI", 7.8F)
        button.TabStop = False
        ToolTipMain.SetToolTip(button, toolTipText)
    End Sub

    ''' <summary>
    ''' Items.Clear makes a repeated call rebuild the list instead of appending duplicates. The
    ''' names "mm", "%" and "mm + %" also serve as translation key suffixes.
    ''' </summary>
    Private Sub PopulateDisplayModes()
        ComboBoxDisplayMode.Items.Clear()
        ComboBoxDisplayMode.Items.Add(New MeasurementDisplayOption("mm", OMRMeasurementDisplayMode.Millimeters))
        ComboBoxDisplayMode.Items.Add(New MeasurementDisplayOption("%", OMRMeasurementDisplayMode.Percentage))
        ComboBoxDisplayMode.Items.Add(New MeasurementDisplayOption("mm + %", OMRMeasurementDisplayMode.Both))
        ' Index 2 is the "mm + %" entry, which maps to Both.
        ComboBoxDisplayMode.SelectedIndex = 2
    End Sub

    ''' <summary>
    ''' Eight fixed colors. Each Name, from Blue to Black, is both the English label and the key
    ''' suffix used by ApplyLocalizedLanguage.
    ''' </summary>
    Private Sub PopulateColors()
        ComboBoxMeasurementColor.Items.Clear()
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Blue", Color.FromArgb(47, 136, 229)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Magenta", Color.FromArgb(220, 61, 174)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Orange", Color.FromArgb(244, 143, 33)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Green", Color.FromArgb(63, 177, 94)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Red", Color.FromArgb(225, 73, 73)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Cyan", Color.FromArgb(54, 190, 209)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Purple", Color.FromArgb(142, 83, 207)))
        ComboBoxMeasurementColor.Items.Add(New MeasurementColorOption("Black", Color.FromArgb(38, 38, 38)))
        ' Index 0 selects Blue, which matches the fallback in MeasurementColor.
        ComboBoxMeasurementColor.SelectedIndex = 0
    End Sub

    Private Sub WireEvents()
        ' Each mode button toggles its own mode through ToggleMode, so the four buttons act like a
        ' radio group that can also be switched off entirely.
        AddHandler ButtonDistance.Click, Sub(sender As Object, e As EventArgs)
                                             ToggleMode(OMRMeasurementToolMode.Distance)
                                         End Sub
        AddHandler ButtonReferencePoint.Click, Sub(sender As Object, e As EventArgs)
                                                   ToggleMode(OMRMeasurementToolMode.ReferencePoint)
                                               End Sub
        AddHandler ButtonHorizontalSymmetry.Click, Sub(sender As Object, e As EventArgs)
                                                       ToggleMode(OMRMeasurementToolMode.HorizontalSymmetry)
                                                   End Sub
        AddHandler ButtonVerticalSymmetry.Click, Sub(sender As Object, e As EventArgs)
                                                     ToggleMode(OMRMeasurementToolMode.VerticalSymmetry)
                                                 End Sub
        ' The check boxes and both combo selections share one handler that only raises
        ' SettingsChanged. The event carries no data, so the host must read the current values
        ' through the public properties.
        AddHandler CheckBoxHorizontalCenter.CheckedChanged, AddressOf AnySettingChanged
        AddHandler CheckBoxVerticalCenter.CheckedChanged, AddressOf AnySettingChanged
        AddHandler ComboBoxDisplayMode.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler ComboBoxMeasurementColor.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler ComboBoxMeasurementColor.DrawItem, AddressOf ComboBoxMeasurementColor_DrawItem
        ' Clear Last and Clear All only forward requests. The panel holds no measurements itself,
        ' so removing them is left to whoever handles these events.
        AddHandler ButtonClearLast.Click, Sub(sender As Object, e As EventArgs)
                                              RaiseEvent ClearLastRequested(Me, EventArgs.Empty)
                                          End Sub
        AddHandler ButtonClearAll.Click, Sub(sender As Object, e As EventArgs)
                                             RaiseEvent ClearAllRequested(Me, EventArgs.Empty)
                                         End Sub
    End Sub

    ''' <summary>
    ''' Clicking the armed mode's button disarms it, and clicking any other mode button switches
    ''' straight to that mode. For example, with Distance armed, a click on Point arms
    ''' ReferencePoint, and a second click on Point returns to None.
    ''' </summary>
    Private Sub ToggleMode(requestedMode As OMRMeasurementToolMode)
        If _mode = requestedMode Then
            _mode = OMRMeasurementToolMode.None
        Else
            _mode = requestedMode
        End If

        UpdateModeButtons()
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Because _mode holds a single value, at most one button gets ButtonActiveColor and all the
    ''' others are reset, so a previously armed button never stays highlighted.
    ''' </summary>
    Private Sub UpdateModeButtons()
        ApplyModeVisual(ButtonDistance, _mode = OMRMeasurementToolMode.Distance)
        ApplyModeVisual(ButtonReferencePoint, _mode = OMRMeasurementToolMode.ReferencePoint)
        ApplyModeVisual(ButtonHorizontalSymmetry, _mode = OMRMeasurementToolMode.HorizontalSymmetry)
        ApplyModeVisual(ButtonVerticalSymmetry, _mode = OMRMeasurementToolMode.VerticalSymmetry)
    End Sub

    Private Shared Sub ApplyModeVisual(button As Button, isActive As Boolean)
        button.BackColor = If(isActive, ButtonActiveColor, ButtonBackColor)
    End Sub

    Private Sub AnySettingChanged(sender As Object, e As EventArgs)
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub ComboBoxMeasurementColor_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' DrawBackground paints the highlight for a selected item, and e.ForeColor below matches
        ' that state, so the text stays readable on the highlight.
        e.DrawBackground()

        ' Index is −1 when the combo paints with no item, for example with an empty selection; in
        ' that case only the background is drawn, with no swatch or text.
        If e.Index >= 0 AndAlso e.Index < ComboBoxMeasurementColor.Items.Count Then
            Dim ColorOption As MeasurementColorOption = CType(ComboBoxMeasurementColor.Items(e.Index), MeasurementColorOption)
            ' With the 20 px ItemHeight the swatch is 12 × 12 px, placed 4 px in from the top-left
            ' corner. Math.Max keeps it at least 8 px tall if items are ever shorter than 16 px.
            Dim SwatchRect As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top + 4, 12, Math.Max(8, e.Bounds.Height - 8))
            Dim TextRect As Rectangle

            Using SwatchBrush As New SolidBrush(ColorOption.Value)
                e.Graphics.FillRectangle(SwatchBrush, SwatchRect)
            End Using

            e.Graphics.DrawRectangle(Pens.DimGray, SwatchRect)

            ' Text starts 6 px right of the swatch and ends 2 px before the item's right edge. For
            ' example, bounds from x 0 to 120 give a swatch ending at 16, so the text starts at x
            ' 22 with width 120 − 16 − 8 = 96. Math.Max prevents a negative width on a very narrow
            ' combo.
            TextRect = New Rectangle(SwatchRect.Right + 6, e.Bounds.Top, Math.Max(0, e.Bounds.Right - SwatchRect.Right - 8), e.Bounds.Height)
            ' DisplayName is drawn rather than Name, so translated color names appear as soon as
            ' the combo is invalidated.
            TextRenderer.DrawText(e.Graphics, ColorOption.DisplayName, e.Font, TextRect, e.ForeColor,
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Entry of the display-mode combo. Name is the fixed English label and translation key suffix,
    ''' DisplayName is the text shown, and Value is the mode that DisplayMode returns.
    ''' </summary>
    Private NotInheritable Class MeasurementDisplayOption

        Private _Name As String
        Private _DisplayName As String
        Private _Value As OMRMeasurementDisplayMode

        Public Sub New(nameValue As String, modeValue As OMRMeasurementDisplayMode)
            _Name = nameValue
            ' DisplayName starts equal to Name until ApplyLocalizedLanguage replaces it.
            DisplayName = nameValue
            _Value = modeValue
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Property DisplayName As String
            Get
                Return _DisplayName
            End Get
            Set(value As String)
                _DisplayName = value
            End Set
        End Property

        Public ReadOnly Property Value As OMRMeasurementDisplayMode
            Get
                Return _Value
            End Get
        End Property

        ''' <summary>
        ''' The default combo drawing shows ToString, so returning DisplayName is what puts the
        ''' translated text on screen.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

    ''' <summary>
    ''' Color combo counterpart, with the same Name/DisplayName split; Value is the Color that
    ''' MeasurementColor returns.
    ''' </summary>
    Private NotInheritable Class MeasurementColorOption

        Private _Name As String
        Private _DisplayName As String
        Private _Value As Color

        Public Sub New(nameValue As String, colorValue As Color)
            _Name = nameValue
            DisplayName = nameValue
            _Value = colorValue
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public Property DisplayName As String
            Get
                Return _DisplayName
            End Get
            Set(value As String)
                _DisplayName = value
            End Set
        End Property

        Public ReadOnly Property Value As Color
            Get
                Return _Value
            End Get
        End Property

        ''' <summary>
        ''' Returns DisplayName, so anything that shows the item through ToString gets the
        ''' translated name as well.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

End Class
