' Shows a modal dialog for editing the page border and the four writing margins. The constructor
' normalizes the incoming settings, builds every control in code, loads the values clamped to each
' control's range, and only then wires the change handlers. After that, each edit rebuilds a
' normalized settings object from the controls and hands it to the preview. ResultSettings and the
' OK check rebuild from the controls the same way. The chosen colour is kept in a field rather
' than a control, so every rebuild reads it from there.
Option Strict On
Option Explicit On

Partial Friend NotInheritable Class FormQuestionPaperBorderSettings

    ''' <summary>
    ''' Holds the colour picked through ColorDialog, since no control stores it. The constructor
    ''' replaces this Black start value with the source border colour.
    ''' </summary>
    Private SelectedColorValue As Color = Color.Black

    ''' <summary>
    ''' Looks up the text under a key prefixed with this class name and passes the trimmed fallback.
    ''' If the English fallback began or ended with a space, one space is put back on that side, so
    ''' " OK " still comes back padded. Several spaces come back as a single space.
    ''' </summary>
    Private Shared Function Loc(ByVal key As String, ByVal englishFallback As String) As String
        Dim value As String = OMRLanguageBridge.T("FormQuestionPaperBorderSettings." & key, englishFallback.Trim())
        If englishFallback.StartsWith(" ", StringComparison.Ordinal) Then value = " " & value
        If englishFallback.EndsWith(" ", StringComparison.Ordinal) Then value &= " "
        Return value
    End Function

    ''' <summary>
    ''' Rebuilt from the current control values on every read rather than taken from a stored
    ''' result, and the getter does not look at DialogResult.
    ''' </summary>
    Public ReadOnly Property ResultSettings As QuestionPaperPageBorderSettings
        Get
            Return BuildSettingsFromControls()
        End Get
    End Property

    Public Sub New(ByVal initialSettings As QuestionPaperPageBorderSettings)
        Text = Loc("PageBorderAndWritingMargins", "Page Border and Writing Margins")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(700, 495)
        Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ' A null argument is replaced by default settings, and the dialog works on the
        ' CloneSettings result rather than on the argument.
        Dim sourceSettings As QuestionPaperPageBorderSettings = If(initialSettings, New QuestionPaperPageBorderSettings()).CloneSettings()
        ' Normalizing before loading means the controls start from the same rules that
        ' BuildSettingsFromControls applies later.
        sourceSettings.NormalizeForSafeA4(migrateLegacyDefaultPattern:=False)
        SelectedColorValue = sourceSettings.BorderColor

        Dim labelHeading As New Label() With {.AutoSize = True, .Location = New Point(18, 14), .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .Text = Loc("PageBorder", "Page Border")}
        Dim labelPageScope As New Label() With {.AutoSize = False, .Location = New Point(18, 42), .Size = New Size(650, 40), .ForeColor = Color.DimGray, .Text = Loc("AppliesToAllPagesInThisDocumentSetTheBorderAndTheFourWriting", "Applies to all pages in this document. Set the border and the four writing margins used by flowing text.")}

        Dim labelStyle As Label = CreateFieldLabel(Loc("Style", "Style"), 96)
        ComboBoxStyle = New ComboBox() With {.Name = "ComboBoxQuestionPaperBorderStyle", .Location = New Point(150, 92), .Size = New Size(245, 28), .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
        ' Item positions must match the numeric values of QuestionPaperPageBorderStyle, because
        ' SelectedBorderStyle casts the selected index straight to that enum and the constructor
        ' does the reverse.
        ComboBoxStyle.Items.AddRange(New Object() {
                Loc("None", "None"),
                Loc("Single", "Single"),
                Loc("Double", "Double"),
                Loc("Triple", "Triple"),
                Loc("ThinThick", "Thin / Thick"),
                Loc("ThickThin", "Thick / Thin"),
                Loc("ThinThickThin", "Thin / Thick / Thin"),
                Loc("ThickThinThick", "Thick / Thin / Thick"),
                Loc("Dotted", "Dotted"),
                Loc("Dashed", "Dashed")
            })

        Dim labelThickness As Label = CreateFieldLabel(Loc("LineThickness", "Line thickness"), 136)
        ' Thickness runs from 0.1 to 3 mm in 0.1 mm steps and is shown with two decimals. The gap
        ' below runs from 0 to 10 mm.
        NumericLineThickness = CreateMillimetreNumeric(150, 132, 0.1D, 3D, 0.1D, 2)
        Dim labelBorderGap As Label = CreateFieldLabel(Loc("BorderGap", "Border gap"), 176)
        NumericBorderGap = CreateMillimetreNumeric(150, 172, 0D, 10D, 0.1D, 2)
        Dim labelPageEdgeDistance As Label = CreateFieldLabel(Loc("DistanceFromPageEdge", "Distance from page edge"), 216)
        ' The 15 mm minimum here and on the margins is the print-safety floor that
        ' labelPrintSafety tells the user about.
        NumericPageEdgeDistance = CreateMillimetreNumeric(150, 212, 15D, 40D, 0.5D, 1)
        Dim labelContentPadding As Label = CreateFieldLabel(Loc("ContentPadding", "Content padding"), 256)
        NumericContentPadding = CreateMillimetreNumeric(150, 252, 0D, 40D, 0.5D, 1)

        Dim labelColor As Label = CreateFieldLabel(Loc("Color", "Color"), 296)
        ButtonColor = New Button() With {.Name = "ButtonQuestionPaperBorderColor", .Location = New Point(150, 292), .Size = New Size(245, 30), .Text = Loc("ChooseColor", "Choose Color..."), .UseVisualStyleBackColor = False}

        Dim labelMargins As New Label() With {.AutoSize = False, .Location = New Point(18, 334), .Size = New Size(377, 22), .TextAlign = ContentAlignment.MiddleLeft, .Text = Loc("WritingMarginsMillimetres", "Writing margins (millimetres)")}
        Dim labelMarginTop As Label = CreateMarginLabel(Loc("Top", "Top"), 18, 356)
        Dim labelMarginRight As Label = CreateMarginLabel(Loc("Right", "Right"), 108, 356)
        Dim labelMarginBottom As Label = CreateMarginLabel(Loc("Bottom", "Bottom"), 198, 356)
        Dim labelMarginLeft As Label = CreateMarginLabel(Loc("Left", "Left"), 288, 356)
        ' All four margins share the range 15 to 60 mm in 0.5 mm steps, in narrower 84-pixel
        ' boxes.
        NumericMarginTop = CreateMillimetreNumeric(18, 373, 15D, 60D, 0.5D, 1, 84)
        NumericMarginRight = CreateMillimetreNumeric(108, 373, 15D, 60D, 0.5D, 1, 84)
        NumericMarginBottom = CreateMillimetreNumeric(198, 373, 15D, 60D, 0.5D, 1, 84)
        NumericMarginLeft = CreateMillimetreNumeric(288, 373, 15D, 60D, 0.5D, 1, 84)

        PreviewControl = New QuestionPaperBorderPreviewControl() With {
            .Name = "QuestionPaperBorderPreview",
            .Location = New Point(425, 92),
            .Size = New Size(245, 315)
        }
        Dim labelPreview As New Label() With {.AutoSize = True, .Location = New Point(425, 72), .Text = Loc("Preview", "Preview")}
        Dim labelPrintSafety As New Label() With {.AutoSize = False, .Location = New Point(18, 408), .Size = New Size(377, 36), .ForeColor = Color.DimGray, .Text = Loc("AllMeasurementsArePhysicalMillimetresPageBorderDistanceAndWr", "All measurements are physical millimetres. Page border distance and writing margins have a 15 mm print-safety minimum.")}

        ' No DialogResult is set on OK, so a click does not close the form by itself and
        ' ButtonOK_Click can refuse.
        ButtonOK = New Button() With {.Name = "ButtonQuestionPaperBorderOK", .Location = New Point(516, 455), .Size = New Size(74, 28), .Text = Loc("OK", "OK"), .UseVisualStyleBackColor = True}
        ' Cancel carries DialogResult.Cancel, so clicking it closes the modal dialog without any
        ' handler.
        ButtonCancelValue = New Button() With {.Name = "ButtonQuestionPaperBorderCancel", .Location = New Point(596, 455), .Size = New Size(74, 28), .Text = Loc("Cancel", "Cancel"), .DialogResult = DialogResult.Cancel, .UseVisualStyleBackColor = True}

        Controls.Add(labelHeading)
        Controls.Add(labelPageScope)
        Controls.Add(labelStyle)
        Controls.Add(ComboBoxStyle)
        Controls.Add(labelThickness)
        Controls.Add(NumericLineThickness)
        Controls.Add(labelBorderGap)
        Controls.Add(NumericBorderGap)
        Controls.Add(labelPageEdgeDistance)
        Controls.Add(NumericPageEdgeDistance)
        Controls.Add(labelContentPadding)
        Controls.Add(NumericContentPadding)
        Controls.Add(labelColor)
        Controls.Add(ButtonColor)
        Controls.Add(labelMargins)
        Controls.Add(labelMarginTop)
        Controls.Add(labelMarginRight)
        Controls.Add(labelMarginBottom)
        Controls.Add(labelMarginLeft)
        Controls.Add(NumericMarginTop)
        Controls.Add(NumericMarginRight)
        Controls.Add(NumericMarginBottom)
        Controls.Add(NumericMarginLeft)
        Controls.Add(labelPreview)
        Controls.Add(PreviewControl)
        Controls.Add(labelPrintSafety)
        Controls.Add(ButtonOK)
        Controls.Add(ButtonCancelValue)

        ' The enum value becomes the combo index. Anything outside the item range falls back to
        ' the first item.
        Dim selectedIndex As Integer = CInt(sourceSettings.Style)
        If selectedIndex < 0 OrElse selectedIndex >= ComboBoxStyle.Items.Count Then selectedIndex = 0
        ComboBoxStyle.SelectedIndex = selectedIndex
        ' Assigning a value outside Minimum or Maximum to NumericUpDown.Value throws
        ' ArgumentOutOfRangeException, so every stored value is clamped first. For example, a
        ' stored thickness of 0.05 loads as 0.1 and 5 loads as 3.
        NumericLineThickness.Value = ClampDecimal(sourceSettings.LineThicknessMm, NumericLineThickness)
        NumericBorderGap.Value = ClampDecimal(sourceSettings.BorderGapMm, NumericBorderGap)
        NumericPageEdgeDistance.Value = ClampDecimal(sourceSettings.DistanceFromPageEdgeMm, NumericPageEdgeDistance)
        NumericContentPadding.Value = ClampDecimal(sourceSettings.ContentPaddingMm, NumericContentPadding)
        NumericMarginTop.Value = ClampDecimal(sourceSettings.TopMarginMm, NumericMarginTop)
        NumericMarginRight.Value = ClampDecimal(sourceSettings.RightMarginMm, NumericMarginRight)
        NumericMarginBottom.Value = ClampDecimal(sourceSettings.BottomMarginMm, NumericMarginBottom)
        NumericMarginLeft.Value = ClampDecimal(sourceSettings.LeftMarginMm, NumericMarginLeft)

        ' Handlers are attached only after the initial values are set, so loading does not trigger
        ' a preview rebuild for each field. The explicit update calls at the end of the
        ' constructor then run once.
        AddHandler ComboBoxStyle.SelectedIndexChanged, AddressOf SettingsControl_Changed
        AddHandler NumericLineThickness.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericBorderGap.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericPageEdgeDistance.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericContentPadding.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericMarginTop.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericMarginRight.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericMarginBottom.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler NumericMarginLeft.ValueChanged, AddressOf SettingsControl_Changed
        AddHandler ButtonColor.Click, AddressOf ButtonColor_Click
        AddHandler ButtonOK.Click, AddressOf ButtonOK_Click

        ' Pressing Enter clicks ButtonOK and so still passes through the writing-area check.
        ' Pressing Escape acts like Cancel.
        AcceptButton = ButtonOK
        CancelButton = ButtonCancelValue
        UpdateColorButtonAppearance()
        UpdateControlAvailability()
        UpdatePreview()
    End Sub

    Private Shared Function CreateFieldLabel(ByVal caption As String, ByVal topValue As Integer) As Label
        Return New Label() With {.AutoSize = False, .Location = New Point(18, topValue), .Size = New Size(126, 24), .TextAlign = ContentAlignment.MiddleLeft, .Text = caption}
    End Function

    Private Shared Function CreateMarginLabel(ByVal caption As String, ByVal leftValue As Integer, ByVal topValue As Integer) As Label
        Return New Label() With {.AutoSize = False, .Location = New Point(leftValue, topValue), .Size = New Size(84, 18), .TextAlign = ContentAlignment.MiddleCenter, .Text = caption}
    End Function

    ''' <summary>
    ''' Creates a right-aligned spin box with the given range, step and decimals. Width defaults to
    ''' 245 pixels, the column width used by the field controls.
    ''' </summary>
    Private Shared Function CreateMillimetreNumeric(ByVal leftValue As Integer, ByVal topValue As Integer, ByVal minimumValue As Decimal, ByVal maximumValue As Decimal, ByVal incrementValue As Decimal, ByVal decimalPlacesValue As Integer, Optional ByVal widthValue As Integer = 245) As NumericUpDown
        Dim control As New NumericUpDown() With {
            .Location = New Point(leftValue, topValue),
            .Size = New Size(widthValue, 28),
            .Minimum = minimumValue,
            .Maximum = maximumValue,
            .Increment = incrementValue,
            .DecimalPlaces = decimalPlacesValue
        }
        control.TextAlign = HorizontalAlignment.Right
        control.ThousandsSeparator = False
        Return control
    End Function

    ''' <summary>
    ''' Converts a Double to Decimal and pins it between the control's Minimum and Maximum. CDec
    ''' raises OverflowException for NaN, infinities or magnitudes beyond the Decimal range.
    ''' </summary>
    Private Shared Function ClampDecimal(ByVal value As Double, ByVal control As NumericUpDown) As Decimal
        Dim requested As Decimal = CDec(value)
        Return Math.Max(control.Minimum, Math.Min(control.Maximum, requested))
    End Function

    ''' <summary>
    ''' Every field shares this handler: each edit re-evaluates which fields apply and then
    ''' refreshes the preview.
    ''' </summary>
    Private Sub SettingsControl_Changed(ByVal sender As Object, ByVal e As EventArgs)
        UpdateControlAvailability()
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' With style None, thickness, page-edge distance, padding and colour are disabled. The margins
    ''' stay enabled for every style.
    ''' </summary>
    Private Sub UpdateControlAvailability()
        Dim style As QuestionPaperPageBorderStyle = SelectedBorderStyle()
        Dim visibleBorder As Boolean = style <> QuestionPaperPageBorderStyle.None
        NumericLineThickness.Enabled = visibleBorder
        NumericPageEdgeDistance.Enabled = visibleBorder
        NumericContentPadding.Enabled = visibleBorder
        ButtonColor.Enabled = visibleBorder
        NumericMarginTop.Enabled = True
        NumericMarginRight.Enabled = True
        NumericMarginBottom.Enabled = True
        NumericMarginLeft.Enabled = True
        ' The gap is enabled only for the multi-line styles. Single, Dotted, Dashed and None
        ' disable it, while its value is still read into the settings.
        Select Case style
            Case QuestionPaperPageBorderStyle.DoubleLine,
                 QuestionPaperPageBorderStyle.TripleLine,
                 QuestionPaperPageBorderStyle.ThinThick,
                 QuestionPaperPageBorderStyle.ThickThin,
                 QuestionPaperPageBorderStyle.ThinThickThin,
                 QuestionPaperPageBorderStyle.ThickThinThick
                NumericBorderGap.Enabled = True
            Case Else
                NumericBorderGap.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' If the user cancels, the colour stays unchanged. The early Return still disposes the dialog
    ''' through Using.
    ''' </summary>
    Private Sub ButtonColor_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New ColorDialog()
            dialog.Color = SelectedColorValue
            dialog.FullOpen = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            SelectedColorValue = dialog.Color
            UpdateColorButtonAppearance()
            UpdatePreview()
        End Using
    End Sub

    Private Sub UpdateColorButtonAppearance()
        ButtonColor.BackColor = SelectedColorValue
        ' White text is used on dark backgrounds. Pure blue (0,0,255) gives 29, below 128, so it
        ' gets white text. Yellow (255,255,0) gives 225.93, which rounds to 226, so it gets black
        ' text.
        ButtonColor.ForeColor = If(GetPerceivedBrightness(SelectedColorValue) < 128, Color.White, Color.Black)
    End Sub

    Private Shared Function GetPerceivedBrightness(ByVal value As Color) As Integer
        ' The weights sum to 1000, so the result stays within 0 to 255. CInt rounds halves to
        ' even.
        Return CInt((CDbl(value.R) * 299.0R + CDbl(value.G) * 587.0R + CDbl(value.B) * 114.0R) / 1000.0R)
    End Function

    Private Sub UpdatePreview()
        ' The preview receives normalized values, so it can differ from the spin boxes if
        ' normalization adjusts something, because nothing writes the normalized values back to
        ' the controls.
        PreviewControl.PreviewSettings = BuildSettingsFromControls()
    End Sub

    ''' <summary>
    ''' Returns a new object on every call. Normalization runs after all fields are copied, so its
    ''' rules see the complete set of values.
    ''' </summary>
    Private Function BuildSettingsFromControls() As QuestionPaperPageBorderSettings
        Dim settings As New QuestionPaperPageBorderSettings() With {
            .Style = SelectedBorderStyle(),
            .ColorArgb = SelectedColorValue.ToArgb(),
            .LineThicknessMm = CDbl(NumericLineThickness.Value),
            .BorderGapMm = CDbl(NumericBorderGap.Value),
            .DistanceFromPageEdgeMm = CDbl(NumericPageEdgeDistance.Value),
            .ContentPaddingMm = CDbl(NumericContentPadding.Value),
            .TopMarginMm = CDbl(NumericMarginTop.Value),
            .RightMarginMm = CDbl(NumericMarginRight.Value),
            .BottomMarginMm = CDbl(NumericMarginBottom.Value),
            .LeftMarginMm = CDbl(NumericMarginLeft.Value)
        }
        settings.NormalizeForSafeA4(migrateLegacyDefaultPattern:=False)
        Return settings
    End Function

    Private Function SelectedBorderStyle() As QuestionPaperPageBorderStyle
        Dim selectedIndex As Integer = ComboBoxStyle.SelectedIndex
        ' Returns None when nothing is selected or when the index is not a defined enum value.
        ' Otherwise the index is cast directly to the enum, so index 9, "Dashed", must equal the
        ' enum's Dashed value.
        If selectedIndex < 0 OrElse Not [Enum].IsDefined(GetType(QuestionPaperPageBorderStyle), selectedIndex) Then Return QuestionPaperPageBorderStyle.None
        Return CType(selectedIndex, QuestionPaperPageBorderStyle)
    End Function

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim settings As QuestionPaperPageBorderSettings = BuildSettingsFromControls()
        ' The code treats the four insets as ordered top, right, bottom, left: width subtracts
        ' indices 1 and 3, and height subtracts indices 0 and 2.
        Dim contentInsets As IReadOnlyList(Of Double) = settings.GetContentInsetSidesMm()
        ' Checked against a 210 by 297 mm A4 page. For example, left and right insets of 95 mm
        ' leave 20 mm, which passes, while 95.5 mm each leave 19 mm, which is rejected.
        Dim contentWidth As Double = 210.0R - contentInsets(1) - contentInsets(3)
        Dim contentHeight As Double = 297.0R - contentInsets(0) - contentInsets(2)
        ' On rejection the warning is shown and the method returns without setting DialogResult,
        ' so the dialog stays open with the user's values intact.
        If contentWidth < 20.0R OrElse contentHeight < 20.0R Then
            MessageBox.Show(Me, Loc("TheSelectedBorderSettingsLeaveNoUsableWritingArea", "The selected border settings leave no usable writing area."), Loc("PageBorder", "Page Border"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Setting DialogResult to OK is what the caller checks after ShowDialog. Close then ends
        ' the modal loop.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
