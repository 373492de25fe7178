' Shows a tool window that edits how selections look (border colour, width, dash style, opacity,
' marching animation and corner handles) and draws a live preview of the result. The constructor
' builds the layout, wires every editor and loads a clone of the store's current settings.
' LoadSettings fills the controls while _isLoadingControls is set, so the change events this fires
' do not commit anything. After that, each user edit reaches CommitControlsToSettings, which
' copies every control into _settings, refreshes the enabled states and the preview, saves through
' OMRSelectionAppearanceStore and raises SettingsChanged with a copy. The preview control repaints
' from its own clone and animates the dash offset on a timer.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Closing the window as a user only hides it, because OnFormClosing cancels that close. The same
''' instance, with its controls and event subscribers, is kept between showings.
''' </summary>
Public NotInheritable Class FormSelectionAppearance
    Inherits Form

    Private ReadOnly _preview As SelectionAppearancePreviewControl
    Private ReadOnly _buttonBorderColor As Button
    Private ReadOnly _numericBorderWidth As NumericUpDown
    Private ReadOnly _comboBorderStyle As ComboBox
    Private ReadOnly _numericOpacity As NumericUpDown
    Private ReadOnly _checkMovableBorder As CheckBox
    Private ReadOnly _numericAnimationSpeed As NumericUpDown
    Private ReadOnly _checkShowHandles As CheckBox
    Private ReadOnly _numericHandleSize As NumericUpDown
    Private ReadOnly _buttonHandleFillColor As Button
    Private ReadOnly _buttonHandleBorderColor As Button
    Private ReadOnly _numericHandleBorderWidth As NumericUpDown
    Private ReadOnly _buttonReset As Button
    Private ReadOnly _buttonClose As Button

    ''' <summary>
    ''' Working copy owned by this form. LoadSettings replaces it with a clone, and
    ''' CommitControlsToSettings changes it in place. The preview and event handlers only ever
    ''' receive clones of it.
    ''' </summary>
    Private _settings As OMRSelectionAppearanceSettings
    ''' <summary>
    ''' True while LoadSettings writes into the controls. Setting Value, Checked or SelectedIndex
    ''' raises their change events, and without this guard each of those would commit and save a
    ''' half-loaded state.
    ''' </summary>
    Private _isLoadingControls As Boolean

    ''' <summary>
    ''' Adds the "FormSelectionAppearance." prefix before the lookup, so key "Text" is resolved as
    ''' "FormSelectionAppearance.Text", with the English text passed along as the fallback.
    ''' </summary>
    Private Shared Function Loc(key As String, englishFallback As String) As String
        Return OMRLanguageBridge.T("FormSelectionAppearance." & key, englishFallback)
    End Function

    ''' <summary>
    ''' Raised after every commit and after a reset, always with a clone, so a handler can keep the
    ''' object without later edits changing it.
    ''' </summary>
    Public Event SettingsChanged(sender As Object, settings As OMRSelectionAppearanceSettings)

    Public Sub New()
        MyBase.New()

        Text = Loc("Text", "Selection Appearance")
        Name = "FormSelectionAppearance"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(390, 590)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point)
        BackColor = Color.FromArgb(245, 245, 245)

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5,
            .Padding = New Padding(10),
            .BackColor = BackColor
        }
        With root
            ' The four fixed rows hold the preview, border, animation and handle groups and add up
            ' to 517 px. With 10 px padding top and bottom in the 590 px client height, about 53
            ' px remain for the percent row with the buttons.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 118.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 162.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 92.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 145.0!))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        End With
        Controls.Add(root)

        _preview = New SelectionAppearancePreviewControl() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8)
        }
        root.Controls.Add(_preview, 0, 0)

        Dim borderGroup = CreateGroup(Loc("GroupBorder", "Border"))
        root.Controls.Add(borderGroup, 0, 1)
        Dim borderTable = CreatePropertyTable(4)
        borderGroup.Controls.Add(borderTable)

        _buttonBorderColor = CreateColorButton()
        _numericBorderWidth = CreateDecimalNumeric(0.5D, 8.0D, 0.5D, 2.0D)
        _comboBorderStyle = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' The list index is cast straight to OMRSelectionBorderStyle and back, so item order must
        ' follow the enum's numeric values: index 0 is Solid through index 3 for Dash Dot.
        _comboBorderStyle.Items.AddRange(New Object() {Loc("StyleSolid", "Solid"), Loc("StyleDashed", "Dashed"), Loc("StyleDotted", "Dotted"), Loc("StyleDashDot", "Dash Dot")})
        _numericOpacity = CreateIntegerNumeric(10, 100, 5, 100)

        AddPropertyRow(borderTable, 0, Loc("Color", "Color"), _buttonBorderColor)
        AddPropertyRow(borderTable, 1, Loc("Width", "Width (px)"), _numericBorderWidth)
        AddPropertyRow(borderTable, 2, Loc("Style", "Style"), _comboBorderStyle)
        AddPropertyRow(borderTable, 3, Loc("Opacity", "Opacity (%)"), _numericOpacity)

        Dim animationGroup = CreateGroup(Loc("GroupAnimation", "Animation"))
        root.Controls.Add(animationGroup, 0, 2)
        Dim animationTable = CreatePropertyTable(2)
        animationGroup.Controls.Add(animationTable)

        _checkMovableBorder = New CheckBox() With {
            .Text = Loc("MovableSelectionBorder", "Movable Selection Border"),
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Checked = False
        }
        _numericAnimationSpeed = CreateIntegerNumeric(1, 10, 1, 5)

        ' The check box spans both columns of row 0 instead of using the label and value layout of
        ' AddPropertyRow.
        animationTable.Controls.Add(_checkMovableBorder, 0, 0)
        animationTable.SetColumnSpan(_checkMovableBorder, 2)
        AddPropertyRow(animationTable, 1, Loc("Speed", "Speed"), _numericAnimationSpeed)

        Dim handleGroup = CreateGroup(Loc("GroupHandles", "Handles"))
        root.Controls.Add(handleGroup, 0, 3)
        Dim handleTable = CreatePropertyTable(4)
        handleGroup.Controls.Add(handleTable)

        _checkShowHandles = New CheckBox() With {
            .Text = Loc("ShowHandles", "Show Handles"),
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Checked = True
        }
        _numericHandleSize = CreateDecimalNumeric(4.0D, 24.0D, 1.0D, 8.0D)
        _buttonHandleFillColor = CreateColorButton()
        _buttonHandleBorderColor = CreateColorButton()
        _numericHandleBorderWidth = CreateDecimalNumeric(0.5D, 6.0D, 0.5D, 2.0D)

        handleTable.Controls.Add(_checkShowHandles, 0, 0)
        handleTable.SetColumnSpan(_checkShowHandles, 2)
        AddPropertyRow(handleTable, 1, Loc("Size", "Size (px)"), _numericHandleSize)
        ' Fill and border colour buttons share one value cell, split evenly by CreateTwoColorHost.
        AddPropertyRow(handleTable, 2, Loc("FillBorder", "Fill / Border"), CreateTwoColorHost(_buttonHandleFillColor, _buttonHandleBorderColor))
        AddPropertyRow(handleTable, 3, Loc("BorderWidth", "Border Width (px)"), _numericHandleBorderWidth)

        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0, 8, 0, 0)
        }
        root.Controls.Add(actions, 0, 4)
        _buttonClose = New Button() With {
            .Text = Loc("Close", "Close"),
            .AutoSize = True,
            .MinimumSize = New Size(82, 29)
        }
        _buttonReset = New Button() With {
            .Text = Loc("Reset", "Reset"),
            .AutoSize = True,
            .MinimumSize = New Size(82, 29)
        }
        ' With RightToLeft flow the first control added sits at the right edge, so Close is
        ' rightmost and Reset appears to its left.
        actions.Controls.Add(_buttonClose)
        actions.Controls.Add(_buttonReset)

        ' There is no OK or Cancel: each edit is applied and saved at once. Colour buttons go
        ' through a dialog first, while the other editors commit directly through
        ' AnySettingChanged.
        AddHandler _buttonBorderColor.Click, AddressOf BorderColor_Click
        AddHandler _buttonHandleFillColor.Click, AddressOf HandleFillColor_Click
        AddHandler _buttonHandleBorderColor.Click, AddressOf HandleBorderColor_Click
        AddHandler _numericBorderWidth.ValueChanged, AddressOf AnySettingChanged
        AddHandler _comboBorderStyle.SelectedIndexChanged, AddressOf AnySettingChanged
        AddHandler _numericOpacity.ValueChanged, AddressOf AnySettingChanged
        AddHandler _checkMovableBorder.CheckedChanged, AddressOf AnySettingChanged
        AddHandler _numericAnimationSpeed.ValueChanged, AddressOf AnySettingChanged
        AddHandler _checkShowHandles.CheckedChanged, AddressOf AnySettingChanged
        AddHandler _numericHandleSize.ValueChanged, AddressOf AnySettingChanged
        AddHandler _numericHandleBorderWidth.ValueChanged, AddressOf AnySettingChanged
        AddHandler _buttonReset.Click, AddressOf Reset_Click
        AddHandler _buttonClose.Click, AddressOf Close_Click

        ' A clone is loaded so that edits in this form change nothing in the store's current
        ' object except through Save.
        LoadSettings(OMRSelectionAppearanceStore.Current.Clone())
    End Sub

    ''' <summary>
    ''' Nothing is ignored and leaves the form as it was. Each numeric value is clamped into its
    ''' control's range, because NumericUpDown.Value rejects values outside Minimum to Maximum; a
    ''' stored border width of 12, for example, shows as 8. Loading neither saves nor raises
    ''' SettingsChanged.
    ''' </summary>
    Public Sub LoadSettings(settings As OMRSelectionAppearanceSettings)
        If settings Is Nothing Then Return

        _isLoadingControls = True
        Try
            _settings = settings.Clone()
            SetColorButton(_buttonBorderColor, Color.FromArgb(_settings.BorderColorArgb))
            _numericBorderWidth.Value = ClampDecimal(_settings.BorderWidthPx, _numericBorderWidth.Minimum, _numericBorderWidth.Maximum)
            ' The enum value is limited to the four list items: a stored value of 7 selects index
            ' 3, and -1 selects index 0.
            _comboBorderStyle.SelectedIndex = Math.Max(0, Math.Min(3, CInt(_settings.BorderStyle)))
            _numericOpacity.Value = ClampDecimal(CDec(_settings.BorderOpacityPercent), _numericOpacity.Minimum, _numericOpacity.Maximum)
            _checkMovableBorder.Checked = _settings.MovableSelectionBorder
            _numericAnimationSpeed.Value = ClampDecimal(CDec(_settings.AnimationSpeed), _numericAnimationSpeed.Minimum, _numericAnimationSpeed.Maximum)
            _checkShowHandles.Checked = _settings.ShowHandles
            _numericHandleSize.Value = ClampDecimal(_settings.HandleSizePx, _numericHandleSize.Minimum, _numericHandleSize.Maximum)
            SetColorButton(_buttonHandleFillColor, Color.FromArgb(_settings.HandleFillColorArgb))
            SetColorButton(_buttonHandleBorderColor, Color.FromArgb(_settings.HandleBorderColorArgb))
            _numericHandleBorderWidth.Value = ClampDecimal(_settings.HandleBorderWidthPx, _numericHandleBorderWidth.Minimum, _numericHandleBorderWidth.Maximum)
            ' Runs after both check boxes are set, because the enabled states are read from them.
            UpdateEnabledStates()
            UpdatePreview()
        Finally
            _isLoadingControls = False
        End Try
    End Sub

    Private Sub AnySettingChanged(sender As Object, e As EventArgs)
        If _isLoadingControls Then Return
        CommitControlsToSettings()
    End Sub

    Private Sub BorderColor_Click(sender As Object, e As EventArgs)
        ChooseColor(_buttonBorderColor)
    End Sub

    Private Sub HandleFillColor_Click(sender As Object, e As EventArgs)
        ChooseColor(_buttonHandleFillColor)
    End Sub

    Private Sub HandleBorderColor_Click(sender As Object, e As EventArgs)
        ChooseColor(_buttonHandleBorderColor)
    End Sub

    ''' <summary>
    ''' The dialog opens on the button's current colour. Cancelling returns before anything is
    ''' committed, so only a confirmed colour is saved.
    ''' </summary>
    Private Sub ChooseColor(button As Button)
        If button Is Nothing Then Return

        Using dialog As New ColorDialog() With {
            .Color = button.BackColor,
            .FullOpen = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            SetColorButton(button, dialog.Color)
        End Using

        If Not _isLoadingControls Then CommitControlsToSettings()
    End Sub

    ''' <summary>
    ''' Reads every control, not just the one that changed, so _settings always mirrors the whole
    ''' form. The preview is refreshed before the save, so it updates even when saving fails. A
    ''' failed save only shows a warning, and SettingsChanged is still raised afterwards.
    ''' </summary>
    Private Sub CommitControlsToSettings()
        If _settings Is Nothing Then _settings = New OMRSelectionAppearanceSettings()

        _settings.BorderColorArgb = _buttonBorderColor.BackColor.ToArgb()
        _settings.BorderWidthPx = _numericBorderWidth.Value
        ' Max(0, …) turns SelectedIndex -1 (no item selected) into enum value 0.
        _settings.BorderStyle = CType(Math.Max(0, _comboBorderStyle.SelectedIndex), OMRSelectionBorderStyle)
        ' Decimal.ToInt32 drops any fraction; these controls use zero decimal places and whole
        ' increments, so there is none to lose.
        _settings.BorderOpacityPercent = Decimal.ToInt32(_numericOpacity.Value)
        _settings.MovableSelectionBorder = _checkMovableBorder.Checked
        _settings.AnimationSpeed = Decimal.ToInt32(_numericAnimationSpeed.Value)
        _settings.ShowHandles = _checkShowHandles.Checked
        _settings.HandleSizePx = _numericHandleSize.Value
        _settings.HandleFillColorArgb = _buttonHandleFillColor.BackColor.ToArgb()
        _settings.HandleBorderColorArgb = _buttonHandleBorderColor.BackColor.ToArgb()
        _settings.HandleBorderWidthPx = _numericHandleBorderWidth.Value

        UpdateEnabledStates()
        UpdatePreview()
        Try
            OMRSelectionAppearanceStore.Save(_settings)
        Catch ex As Exception
            MessageBox.Show(Me, Loc("SaveFailed", "The selection appearance settings could not be saved.") & Environment.NewLine & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        RaiseEvent SettingsChanged(Me, _settings.Clone())
    End Sub

    ''' <summary>
    ''' Controls that depend on a check box are only disabled, not cleared. Their values are still
    ''' written and saved by CommitControlsToSettings.
    ''' </summary>
    Private Sub UpdateEnabledStates()
        _numericAnimationSpeed.Enabled = _checkMovableBorder.Checked
        _numericHandleSize.Enabled = _checkShowHandles.Checked
        _buttonHandleFillColor.Enabled = _checkShowHandles.Checked
        _buttonHandleBorderColor.Enabled = _checkShowHandles.Checked
        _numericHandleBorderWidth.Enabled = _checkShowHandles.Checked
    End Sub

    Private Sub UpdatePreview()
        If _settings Is Nothing Then Return
        ' Hands over a clone so later in-place changes to _settings cannot reach the preview
        ' without going through this call.
        _preview.Settings = _settings.Clone()
    End Sub

    ''' <summary>
    ''' LoadSettings suppresses commits, so this path does not call Save itself, and the event has
    ''' to be raised here explicitly with a copy of the defaults.
    ''' </summary>
    Private Sub Reset_Click(sender As Object, e As EventArgs)
        Dim defaults = OMRSelectionAppearanceStore.ResetToDefaults()
        LoadSettings(defaults)
        RaiseEvent SettingsChanged(Me, defaults.Clone())
    End Sub

    Private Sub Close_Click(sender As Object, e As EventArgs)
        Hide()
    End Sub

    ''' <summary>
    ''' A close by the user (title-bar button or Alt+F4) is cancelled and turned into Hide. Other
    ''' reasons, such as the application shutting down, close the form normally.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Private Shared Function CreateGroup(title As String) As GroupBox
        Return New GroupBox() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8),
            .Margin = New Padding(0, 0, 0, 8)
        }
    End Function

    ''' <summary>
    ''' Label column gets 48% and value column 52%. Rows share the height equally: four rows get 25%
    ''' each, two rows 50%.
    ''' </summary>
    Private Shared Function CreatePropertyTable(rowCount As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = rowCount,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        With table
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0!))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0!))
            For rowIndex = 0 To rowCount - 1
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0! / rowCount))
            Next
        End With
        Return table
    End Function

    ''' <summary>
    ''' Label goes in column 0 and value in column 1 of the given row. The value control is forced
    ''' to Dock Fill with a 2 px margin, replacing any docking set earlier. AutoEllipsis cuts long
    ''' translated labels short instead of letting them wrap.
    ''' </summary>
    Private Shared Sub AddPropertyRow(table As TableLayoutPanel, row As Integer, labelText As String, valueControl As Control)
        Dim label As New Label() With {
            .Text = labelText,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }
        valueControl.Dock = DockStyle.Fill
        valueControl.Margin = New Padding(2)
        label.Margin = New Padding(2)
        table.Controls.Add(label, 0, row)
        table.Controls.Add(valueControl, 1, row)
    End Sub

    ''' <summary>
    ''' Has no text; the colour is shown only as BackColor, which Flat style lets show fully. White
    ''' is just the start value until LoadSettings sets the real colour.
    ''' </summary>
    Private Shared Function CreateColorButton() As Button
        Return New Button() With {
            .Text = String.Empty,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .MinimumSize = New Size(50, 24),
            .Cursor = Cursors.Hand
        }
    End Function

    Private Shared Function CreateTwoColorHost(firstButton As Button, secondButton As Button) As Control
        Dim table As New TableLayoutPanel() With {
            .ColumnCount = 2,
            .RowCount = 1,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        table.Controls.Add(firstButton, 0, 0)
        table.Controls.Add(secondButton, 1, 0)
        Return table
    End Function

    ''' <summary>
    ''' Minimum and Maximum are set before Value in the initializer, so the start value is checked
    ''' against the new range. Steps under 1 get one decimal place, so 0.5 steps show as "2.5";
    ''' whole steps show integers.
    ''' </summary>
    Private Shared Function CreateDecimalNumeric(minimum As Decimal, maximum As Decimal, increment As Decimal, initialValue As Decimal) As NumericUpDown
        Dim numeric As New NumericUpDown() With {
            .Minimum = minimum,
            .Maximum = maximum,
            .Increment = increment,
            .DecimalPlaces = If(increment < 1.0D, 1, 0),
            .Value = initialValue
        }
        numeric.TextAlign = HorizontalAlignment.Right
        Return numeric
    End Function

    Private Shared Function CreateIntegerNumeric(minimum As Integer, maximum As Integer, increment As Integer, initialValue As Integer) As NumericUpDown
        Dim numeric As New NumericUpDown() With {
            .Minimum = minimum,
            .Maximum = maximum,
            .Increment = increment,
            .DecimalPlaces = 0,
            .Value = initialValue
        }
        numeric.TextAlign = HorizontalAlignment.Right
        Return numeric
    End Function

    ''' <summary>
    ''' Picks readable text for the swatch from weighted brightness. Pure blue (0,0,255) gives about
    ''' 29 and gets white; yellow (255,255,0) gives about 226 and gets black.
    ''' </summary>
    Private Shared Sub SetColorButton(button As Button, colorValue As Color)
        button.BackColor = colorValue
        Dim luminance = colorValue.R * 0.299 + colorValue.G * 0.587 + colorValue.B * 0.114
        button.ForeColor = If(luminance < 130, Color.White, Color.Black)
    End Sub

    ''' <summary>
    ''' Example: 0.2 with range 0.5 to 8 returns 0.5, and 9 returns 8.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Decimal, minimum As Decimal, maximum As Decimal) As Decimal
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

End Class

''' <summary>
''' Draws a sample selection rectangle from its settings: a grey fill, a white halo, the coloured
''' border and, optionally, four corner handles. A 35 ms timer shifts the dash offset to animate the
''' border.
''' </summary>
Friend NotInheritable Class SelectionAppearancePreviewControl
    Inherits Control

    ''' <summary>
    ''' Runs for the control's whole lifetime. The tick handler returns without repainting when no
    ''' animation applies.
    ''' </summary>
    Private ReadOnly _animationTimer As Timer
    Private _settings As OMRSelectionAppearanceSettings
    ''' <summary>
    ''' Only ever decreases from 0 and is put back to 0 once it passes -100, which keeps the value
    ''' small.
    ''' </summary>
    Private _dashOffset As Single

    Public Sub New()
        ' Double buffering avoids flicker from the repaint that happens on every animated tick.
        DoubleBuffered = True
        BackColor = Color.White
        _settings = New OMRSelectionAppearanceSettings()
        _animationTimer = New Timer() With {.Interval = 35}
        AddHandler _animationTimer.Tick, AddressOf AnimationTimer_Tick
        _animationTimer.Start()
    End Sub

    Public Property Settings As OMRSelectionAppearanceSettings
        Get
            Return _settings
        End Get
        Set(value As OMRSelectionAppearanceSettings)
            ' Nothing is replaced by a new default settings object, so OnPaint and DrawHandle
            ' never read a null _settings.
            _settings = If(value, New OMRSelectionAppearanceSettings())
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(Color.White)

        ' Negative inflate values shrink the area by 54 px on the left and right and 27 px on the
        ' top and bottom. A 370 × 110 client area gives a 262 × 56 rectangle at (54, 27).
        Dim selection = RectangleF.Inflate(New RectangleF(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width, ClientRectangle.Height), -54.0F, -27.0F)
        Using fill As New SolidBrush(Color.FromArgb(236, 238, 241))
            e.Graphics.FillRectangle(fill, selection)
        End Using

        Dim borderColor = Color.FromArgb(_settings.BorderColorArgb)
        ' Opacity is clamped to 10–100 and scaled to alpha. 50% gives CInt(127.5), which rounds to
        ' 128 under banker's rounding.
        Dim opacity = Math.Max(10, Math.Min(100, _settings.BorderOpacityPercent))
        borderColor = Color.FromArgb(CInt(255 * opacity / 100.0), borderColor.R, borderColor.G, borderColor.B)

        ' Drawn first and 2 px wider than the border, so a mostly opaque white halo shows around
        ' the border and keeps it visible even at low opacity.
        Using outline As New Pen(Color.FromArgb(225, Color.White), Convert.ToSingle(_settings.BorderWidthPx + 2D))
            e.Graphics.DrawRectangle(outline, selection.X, selection.Y, selection.Width, selection.Height)
        End Using

        Using border As New Pen(borderColor, Convert.ToSingle(_settings.BorderWidthPx))
            ApplyPenDashStyle(border, _settings.BorderStyle)
            ' The offset is applied only to dashed styles with animation on; a solid line has no
            ' dashes to move.
            If _settings.MovableSelectionBorder AndAlso _settings.BorderStyle <> OMRSelectionBorderStyle.Solid Then
                border.DashOffset = _dashOffset
            End If
            e.Graphics.DrawRectangle(border, selection.X, selection.Y, selection.Width, selection.Height)
        End Using

        ' Each handle is centred on one corner of the selection rectangle.
        If _settings.ShowHandles Then
            DrawHandle(e.Graphics, selection.Left, selection.Top)
            DrawHandle(e.Graphics, selection.Right, selection.Top)
            DrawHandle(e.Graphics, selection.Left, selection.Bottom)
            DrawHandle(e.Graphics, selection.Right, selection.Bottom)
        End If
    End Sub

    Private Sub DrawHandle(graphics As Graphics, x As Single, y As Single)
        ' The size is at least 4 px. Taking half the size off x and y centres the circle on the
        ' corner point.
        Dim size = Convert.ToSingle(Math.Max(4D, _settings.HandleSizePx))
        Dim rect As New RectangleF(x - size / 2.0F, y - size / 2.0F, size, size)
        Using fill As New SolidBrush(Color.FromArgb(_settings.HandleFillColorArgb))
            graphics.FillEllipse(fill, rect)
        End Using
        Using border As New Pen(Color.FromArgb(_settings.HandleBorderColorArgb), Convert.ToSingle(_settings.HandleBorderWidthPx))
            graphics.DrawEllipse(border, rect)
        End Using
    End Sub

    Private Sub AnimationTimer_Tick(sender As Object, e As EventArgs)
        If _settings Is Nothing OrElse Not _settings.MovableSelectionBorder OrElse _settings.BorderStyle = OMRSelectionBorderStyle.Solid Then
            Return
        End If
        ' The step per tick is 0.35 + speed × 0.16. Speed 5 gives 1.15 px per 35 ms tick, about 33
        ' px per second; speed 1 gives 0.51 px.
        _dashOffset -= CSng(0.35 + _settings.AnimationSpeed * 0.16)
        If _dashOffset < -100.0F Then _dashOffset = 0.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' Dotted gets round caps. Case Else gives a plain dash, covering Dashed and any value outside
    ''' the enum.
    ''' </summary>
    Private Shared Sub ApplyPenDashStyle(pen As Pen, styleValue As OMRSelectionBorderStyle)
        Select Case styleValue
            Case OMRSelectionBorderStyle.Solid
                pen.DashStyle = DashStyle.Solid
            Case OMRSelectionBorderStyle.Dotted
                pen.DashStyle = DashStyle.Dot
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
            Case OMRSelectionBorderStyle.DashDot
                pen.DashStyle = DashStyle.DashDot
            Case Else
                pen.DashStyle = DashStyle.Dash
        End Select
    End Sub

    ''' <summary>
    ''' The timer is stopped and disposed only on explicit disposal, so no more ticks call
    ''' Invalidate on a disposed control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _animationTimer.Stop()
            _animationTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
