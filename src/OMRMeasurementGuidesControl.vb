''' <summary>
''' Compact guide and ruler settings control for the OMR Designer page.
''' The control only exposes visualization settings. It does not modify the
''' canvas or measurement workflow directly.
''' </summary>
Public NotInheritable Class OMRMeasurementGuidesControl

    ''' <summary>
    ''' Set while the control changes its own check boxes and lists, so SettingControlChanged stays
    ''' quiet. The Try/Finally blocks reset it, so an exception cannot leave notifications switched
    ''' off.
    ''' </summary>
    Private _suppressSettingsChanged As Boolean

    ''' <summary>
    ''' Dark theme colors shared by every instance. PanelBackColor is repeated on the table, check
    ''' boxes and labels so that no other parent color shows through.
    ''' </summary>
    Private Shared ReadOnly PanelBackColor As Color = Color.FromArgb(47, 47, 47)
    Private Shared ReadOnly SecondaryBackColor As Color = Color.FromArgb(58, 58, 58)
    Private Shared ReadOnly MainTextColor As Color = Color.FromArgb(232, 232, 232)
    Private Shared ReadOnly SecondaryTextColor As Color = Color.FromArgb(185, 185, 185)

    ''' <summary>
    ''' Raised with no details. Listeners read the five read-only properties to get the current
    ''' state.
    ''' </summary>
    Public Event SettingsChanged As EventHandler

    Public Sub New()
        LabelTitle = New Label()
        CheckBoxHorizontalRuler = New CheckBox()
        CheckBoxVerticalRuler = New CheckBox()
        CheckBoxMouseCrosshair = New CheckBox()
        LabelXAxisColor = New Label()
        ComboBoxXAxisColor = New ComboBox()
        LabelYAxisColor = New Label()
        ComboBoxYAxisColor = New ComboBox()
        TableLayoutRoot = New TableLayoutPanel()

        Name = "OMRMeasurementGuidesControl"
        BackColor = PanelBackColor
        ForeColor = MainTextColor
        Margin = New Padding(0)
        Padding = New Padding(8, 6, 8, 7)
        MinimumSize = New Size(0, 193)
        TabStop = False

        ' Order matters here. The controls are placed and DrawItem is hooked first, and WireEvents
        ' runs before ApplyLocalizedText. The list filling done in ApplyLocalizedText then raises
        ' SelectedIndexChanged while the suppress flag is set, so no SettingsChanged fires during
        ' construction.
        ConfigureLayout()
        ConfigureTitle()
        ConfigureCheckBoxes()
        ConfigureColorComboBoxes()
        WireEvents()
        ApplyLocalizedText()

        ' Subscribes to a shared event so captions and color names follow later language switches.
        AddHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRLanguageBridge_LanguageChanged
    End Sub

    Public ReadOnly Property ShowHorizontalRuler As Boolean
        Get
            Return CheckBoxHorizontalRuler.Checked
        End Get
    End Property

    Public ReadOnly Property ShowVerticalRuler As Boolean
        Get
            Return CheckBoxVerticalRuler.Checked
        End Get
    End Property

    Public ReadOnly Property ShowMouseCrosshair As Boolean
        Get
            Return CheckBoxMouseCrosshair.Checked
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the same red as the first color option. The fallback is used when no item is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property XAxisColor As Color
        Get
            Return GetSelectedColor(ComboBoxXAxisColor, Color.FromArgb(230, 72, 72))
        End Get
    End Property

    ''' <summary>
    ''' The fallback green matches the second option, which is the default Y axis choice.
    ''' </summary>
    Public ReadOnly Property YAxisColor As Color
        Get
            Return GetSelectedColor(ComboBoxYAxisColor, Color.FromArgb(82, 190, 92))
        End Get
    End Property

    ''' <summary>
    ''' Restores saved state without raising SettingsChanged. A color that matches no option leaves
    ''' that list's current selection unchanged rather than failing.
    ''' </summary>
    Public Sub ApplyStoredSettings(showHorizontalRuler As Boolean,
                                   showVerticalRuler As Boolean,
                                   showMouseCrosshair As Boolean,
                                   xAxisColor As Color,
                                   yAxisColor As Color)
        _suppressSettingsChanged = True

        Try
            CheckBoxHorizontalRuler.Checked = showHorizontalRuler
            CheckBoxVerticalRuler.Checked = showVerticalRuler
            CheckBoxMouseCrosshair.Checked = showMouseCrosshair
            SelectColorOption(ComboBoxXAxisColor, xAxisColor)
            SelectColorOption(ComboBoxYAxisColor, yAxisColor)
        Finally
            _suppressSettingsChanged = False
        End Try
    End Sub

    Private Sub ConfigureLayout()
        TableLayoutRoot.Name = "TableLayoutMeasurementGuides"
        TableLayoutRoot.Dock = DockStyle.Fill
        TableLayoutRoot.BackColor = PanelBackColor
        TableLayoutRoot.Margin = New Padding(0)
        TableLayoutRoot.Padding = New Padding(0)
        TableLayoutRoot.ColumnCount = 2
        TableLayoutRoot.RowCount = 6
        ' Column 0 (39%) holds the color labels and column 1 (61%) holds the color lists, while
        ' rows 0 to 3 span both columns. The six fixed rows total 177 pixels: 28 + 3 × 27 + 2 ×
        ' 34.
        TableLayoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 39.0F))
        TableLayoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 61.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 27.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        TableLayoutRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        Controls.Add(TableLayoutRoot)
    End Sub

    Private Sub ConfigureTitle()
        LabelTitle.Name = "LabelMeasurementGuidesTitle"
        ' The doubled ampersand shows as one "&", because a Label treats a single one as a
        ' mnemonic prefix.
        LabelTitle.Text = "Guides && Rulers"
        LabelTitle.Dock = DockStyle.Fill
        LabelTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelTitle.ForeColor = MainTextColor
        LabelTitle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        LabelTitle.Margin = New Padding(0)
        TableLayoutRoot.Controls.Add(LabelTitle, 0, 0)
        TableLayoutRoot.SetColumnSpan(LabelTitle, 2)
    End Sub

    Private Sub ConfigureCheckBoxes()
        ConfigureGuideCheckBox(CheckBoxHorizontalRuler, "CheckBoxHorizontalRuler", "Horizontal Ruler")
        ConfigureGuideCheckBox(CheckBoxVerticalRuler, "CheckBoxVerticalRuler", "Vertical Ruler")
        ConfigureGuideCheckBox(CheckBoxMouseCrosshair, "CheckBoxMouseCrosshair", "Mouse Crosshair")

        TableLayoutRoot.Controls.Add(CheckBoxHorizontalRuler, 0, 1)
        TableLayoutRoot.SetColumnSpan(CheckBoxHorizontalRuler, 2)

        TableLayoutRoot.Controls.Add(CheckBoxVerticalRuler, 0, 2)
        TableLayoutRoot.SetColumnSpan(CheckBoxVerticalRuler, 2)

        TableLayoutRoot.Controls.Add(CheckBoxMouseCrosshair, 0, 3)
        TableLayoutRoot.SetColumnSpan(CheckBoxMouseCrosshair, 2)
    End Sub

    Private Sub ConfigureGuideCheckBox(checkBox As CheckBox, controlName As String, caption As String)
        checkBox.Name = controlName
        checkBox.Text = caption
        checkBox.Dock = DockStyle.Fill
        checkBox.AutoSize = False
        ' No CheckedChanged handler is attached yet at this point, so setting the default raises
        ' nothing.
        checkBox.Checked = False
        checkBox.BackColor = PanelBackColor
        checkBox.ForeColor = MainTextColor
        checkBox.Font = New Font("Segoe UI", 8.5F, FontStyle.Regular)
        checkBox.FlatStyle = FlatStyle.Flat
        checkBox.Margin = New Padding(0, 0, 0, 0)
        checkBox.TabStop = False
    End Sub

    Private Sub ConfigureColorComboBoxes()
        ConfigureColorLabel(LabelXAxisColor, "LabelXAxisColor", "X Axis Color")
        ConfigureColorLabel(LabelYAxisColor, "LabelYAxisColor", "Y Axis Color")
        ConfigureColorComboBox(ComboBoxXAxisColor, "ComboBoxXAxisColor")
        ConfigureColorComboBox(ComboBoxYAxisColor, "ComboBoxYAxisColor")

        TableLayoutRoot.Controls.Add(LabelXAxisColor, 0, 4)
        TableLayoutRoot.Controls.Add(ComboBoxXAxisColor, 1, 4)
        TableLayoutRoot.Controls.Add(LabelYAxisColor, 0, 5)
        TableLayoutRoot.Controls.Add(ComboBoxYAxisColor, 1, 5)
    End Sub

    ''' <summary>
    ''' Public, so a host can refresh the text. It also runs from the constructor and on every
    ''' language change.
    ''' </summary>
    Public Sub ApplyLocalizedText()
        If IsDisposed OrElse Disposing Then Return

        ' The current colors are read before the lists are rebuilt, because PopulateColorOptions
        ' clears the items and resets the selection to red and green. At construction nothing is
        ' selected yet, so these reads return the fallbacks, red and green.
        Dim xColor As Color = XAxisColor
        Dim yColor As Color = YAxisColor

        _suppressSettingsChanged = True

        Try
            LabelTitle.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.LabelTitle", "Guides && Rulers")
            CheckBoxHorizontalRuler.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.CheckBoxHorizontalRuler", "Horizontal Ruler")
            CheckBoxVerticalRuler.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.CheckBoxVerticalRuler", "Vertical Ruler")
            CheckBoxMouseCrosshair.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.CheckBoxMouseCrosshair", "Mouse Crosshair")
            LabelXAxisColor.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.LabelXAxisColor", "X Axis Color")
            LabelYAxisColor.Text = OMRLanguageBridge.T("OMRMeasurementGuidesControl.LabelYAxisColor", "Y Axis Color")

            ' The lists are rebuilt rather than renamed so the color names come out in the current
            ' language. The captured colors are then selected again, and a color that is not found
            ' keeps the default index.
            PopulateColorOptions()
            SelectColorOption(ComboBoxXAxisColor, xColor)
            SelectColorOption(ComboBoxYAxisColor, yColor)
        Finally
            _suppressSettingsChanged = False
        End Try
    End Sub

    Private Sub ConfigureColorLabel(labelControl As Label, controlName As String, caption As String)
        labelControl.Name = controlName
        labelControl.Text = caption
        labelControl.Dock = DockStyle.Fill
        labelControl.TextAlign = ContentAlignment.MiddleLeft
        labelControl.ForeColor = SecondaryTextColor
        labelControl.BackColor = PanelBackColor
        labelControl.Font = New Font("Segoe UI", 7.8F, FontStyle.Regular)
        labelControl.Margin = New Padding(0)
    End Sub

    Private Sub ConfigureColorComboBox(comboBox As ComboBox, controlName As String)
        comboBox.Name = controlName
        comboBox.Dock = DockStyle.Fill
        comboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' Owner drawing lets ColorComboBox_DrawItem paint a color swatch next to each name.
        ' ItemHeight 19 sets the e.Bounds height that the swatch size is derived from.
        comboBox.DrawMode = DrawMode.OwnerDrawFixed
        comboBox.ItemHeight = 19
        comboBox.FlatStyle = FlatStyle.Flat
        comboBox.BackColor = SecondaryBackColor
        comboBox.ForeColor = MainTextColor
        comboBox.Font = New Font("Segoe UI", 7.8F, FontStyle.Regular)
        comboBox.Margin = New Padding(2, 4, 0, 4)
        comboBox.TabStop = False
        AddHandler comboBox.DrawItem, AddressOf ColorComboBox_DrawItem
    End Sub

    Private Sub PopulateColorOptions()
        ' Clearing drops the selection and raises SelectedIndexChanged, which is why the callers
        ' keep the suppress flag set around this method.
        ComboBoxXAxisColor.Items.Clear()
        ComboBoxYAxisColor.Items.Clear()

        ' The fallbacks in XAxisColor and YAxisColor and the default indices below depend on Red
        ' being first and Green second.
        Dim options As OMRGuideColorOption() = New OMRGuideColorOption() {
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Red", "Red"), Color.FromArgb(230, 72, 72)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Green", "Green"), Color.FromArgb(82, 190, 92)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Blue", "Blue"), Color.FromArgb(70, 125, 235)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Cyan", "Cyan"), Color.FromArgb(55, 190, 205)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Magenta", "Magenta"), Color.FromArgb(220, 80, 190)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Orange", "Orange"), Color.FromArgb(235, 145, 55)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Yellow", "Yellow"), Color.FromArgb(225, 205, 70)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.White", "White"), Color.White),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Gray", "Gray"), Color.FromArgb(175, 175, 175)),
            New OMRGuideColorOption(OMRLanguageBridge.T("OMRMeasurementGuidesControl.Color.Black", "Black"), Color.Black)
        }

        ' Both lists receive the same option instances. OMRGuideColorOption exposes no setters.
        ComboBoxXAxisColor.Items.AddRange(options)
        ComboBoxYAxisColor.Items.AddRange(options)

        ' Defaults are red for the X axis and green for the Y axis.
        ComboBoxXAxisColor.SelectedIndex = 0
        ComboBoxYAxisColor.SelectedIndex = 1
    End Sub

    Private Sub WireEvents()
        AddHandler CheckBoxHorizontalRuler.CheckedChanged, AddressOf SettingControlChanged
        AddHandler CheckBoxVerticalRuler.CheckedChanged, AddressOf SettingControlChanged
        AddHandler CheckBoxMouseCrosshair.CheckedChanged, AddressOf SettingControlChanged
        AddHandler ComboBoxXAxisColor.SelectedIndexChanged, AddressOf SettingControlChanged
        AddHandler ComboBoxYAxisColor.SelectedIndexChanged, AddressOf SettingControlChanged
    End Sub

    ''' <summary>
    ''' One handler serves all five inputs. Only user changes reach listeners, since programmatic
    ''' updates run with the flag set.
    ''' </summary>
    Private Sub SettingControlChanged(sender As Object, e As EventArgs)
        If _suppressSettingsChanged Then Return
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OMRLanguageBridge_LanguageChanged(sender As Object, e As EventArgs)
        ' The shared event can still fire after this control is disposed, so the handler returns
        ' before touching child controls.
        If IsDisposed OrElse Disposing Then Return
        ApplyLocalizedText()
    End Sub

    ''' <summary>
    ''' Compares by ToArgb, so a named color such as Color.White matches an equal color built from
    ''' ARGB values, which Color equality would treat as different. Alpha is part of the match.
    ''' Items that are not OMRGuideColorOption are skipped, and with no match the selection stays as
    ''' it was.
    ''' </summary>
    Private Shared Sub SelectColorOption(comboBox As ComboBox, targetColor As Color)
        If comboBox Is Nothing Then Return

        For i As Integer = 0 To comboBox.Items.Count - 1
            Dim [option] As OMRGuideColorOption = TryCast(comboBox.Items(i), OMRGuideColorOption)

            If [option] Is Nothing Then Continue For

            If [option].Value.ToArgb() = targetColor.ToArgb() Then
                comboBox.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the fallback when the list is missing or when nothing, or a foreign item, is
    ''' selected, for example before PopulateColorOptions has run.
    ''' </summary>
    Private Shared Function GetSelectedColor(comboBox As ComboBox, fallback As Color) As Color
        If comboBox Is Nothing Then Return fallback

        Dim [option] As OMRGuideColorOption = TryCast(comboBox.SelectedItem, OMRGuideColorOption)

        If [option] Is Nothing Then Return fallback
        Return [option].Value
    End Function

    Private Sub ColorComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        Dim comboBox As ComboBox = TryCast(sender, ComboBox)

        ' The index is -1 when there is no item to draw, such as an empty selection. The guard
        ' also rejects indexes past the end of the items.
        If comboBox Is Nothing OrElse e.Index < 0 OrElse e.Index >= comboBox.Items.Count Then Return

        e.DrawBackground()

        Dim item As OMRGuideColorOption = TryCast(comboBox.Items(e.Index), OMRGuideColorOption)

        If item Is Nothing Then
            Return
        End If

        ' The swatch is 14 pixels wide and inset 4 pixels. With ItemHeight 19 its height is 19 - 8
        ' = 11, and Math.Max keeps it at least 8 for smaller bounds.
        Dim swatchRect As New Rectangle(e.Bounds.Left + 4, e.Bounds.Top + 4, 14, Math.Max(8, e.Bounds.Height - 8))

        Using colorBrush As New SolidBrush(item.Value)
            e.Graphics.FillRectangle(colorBrush, swatchRect)
        End Using

        Using outlinePen As New Pen(Color.FromArgb(125, 125, 125))
            e.Graphics.DrawRectangle(outlinePen, swatchRect)
        End Using

        ' Text starts 6 pixels right of the swatch and stops 2 pixels short of the right edge. For
        ' bounds 100 wide at Left 0, swatch.Right is 18, so the text runs from x 24 with width 100
        ' - 18 - 8 = 74. Math.Max stops the width going negative on very narrow bounds.
        Dim textRect As New Rectangle(swatchRect.Right + 6, e.Bounds.Top, Math.Max(0, e.Bounds.Right - swatchRect.Right - 8), e.Bounds.Height)
        ' MainTextColor is used in every state, including the highlighted background painted by
        ' DrawBackground.
        TextRenderer.DrawText(e.Graphics, item.DisplayName, e.Font, textRect, MainTextColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)

        e.DrawFocusRectangle()
    End Sub

End Class

''' <summary>
''' Pairs a display name with a color for the guide color lists.
''' </summary>
Friend NotInheritable Class OMRGuideColorOption
    Private _DisplayName As String
    Private _Value As Color

    Public Sub New(displayName As String, value As Color)
        ' A null name becomes empty, so drawing and ToString never receive Nothing.
        _DisplayName = If(displayName, String.Empty)
        _Value = value
    End Sub

    Public ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    Public ReadOnly Property Value As Color
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' ComboBox uses ToString wherever it needs item text itself, so it gets the display name
    ''' rather than the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class
