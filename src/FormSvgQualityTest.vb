' Builds an A4 optical-mark answer sheet as an inline SVG page, shows it in a WebView2 control and
' exports it to PDF. A toolbar sets bubble color, outline thickness, text color and weight, bubble
' size, spacing and grid size. Each toolbar change updates a field; grid values must first pass
' ValidateGridGeometry. LoadSvgPreview then rebuilds the whole HTML from those fields through
' BuildHtmlDocument and navigates to it. Bubble clicks in the page post an
' "answer|question|option" message back, which the form stores in _selectedAnswers so the choice
' survives the next rebuild. Nothing reaches the WebView until InitializeWebViewAsync, run when
' the form is first shown, sets _isWebViewReady.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Web.WebView2.Core

Partial Public Class FormSvgQualityTest
    Inherits Form

#Region "SVG geometry constants"

    ''' <summary>
    ''' Slider range for the preview zoom in percent; ApplyCurrentZoom divides by 100, so 50 to 300
    ''' gives a ZoomFactor from 0.5 to 3.0.
    ''' </summary>
    Private Const MinimumZoomPercent As Integer = 50
    Private Const DefaultZoomPercent As Integer = 100
    Private Const MaximumZoomPercent As Integer = 300
    ''' <summary>
    ''' Tall enough for the three rows of toolbar controls, placed at y 10, 54 and 98 pixels.
    ''' </summary>
    Private Const ToolbarHeight As Integer = 140

    ''' <summary>
    ''' All millimeter constants are SVG user units, because the page's viewBox of 210 by 297 units
    ''' is drawn at 210mm by 297mm. The answer block starts 72 below the top, clear of the header
    ''' box that spans 15 to 60.
    ''' </summary>
    Private Const AnswerBlockTopMm As Double = 72.0R
    ''' <summary>
    ''' A block this wide, centered on the 210 page, starts at x 15 and so lines up with the
    ''' 180-wide header box.
    ''' </summary>
    Private Const MaximumAnswerBlockWidthMm As Double = 180.0R
    ''' <summary>
    ''' From the top at 72, this height lets the block reach 274, above the lower corner marks that
    ''' begin at 282.
    ''' </summary>
    Private Const MaximumAnswerBlockHeightMm As Double = 202.0R
    ''' <summary>
    ''' Band at the top of the block holding the title at y 78 and the rule at y 84; the first
    ''' bubble row starts just below it, at 89.
    ''' </summary>
    Private Const AnswerBlockTitleHeightMm As Double = 17.0R
    Private Const AnswerBlockHorizontalPaddingMm As Double = 8.0R
    Private Const QuestionNumberAreaWidthMm As Double = 14.0R
    Private Const QuestionNumberToGridGapMm As Double = 5.0R
    Private Const AnswerBlockBottomPaddingMm As Double = 8.0R

#End Region

#Region "Preview state"

    Private _isWebViewReady As Boolean
    ''' <summary>
    ''' Chosen option letter for each question, keyed by 1-based row number, for example 3 to "B".
    ''' Page messages fill it, BuildHtmlDocument reads it to mark selected bubbles,
    ''' PruneSelectedAnswers trims it and the reload button clears it.
    ''' </summary>
    Private ReadOnly _selectedAnswers As New Dictionary(Of Integer, String)()
    Private _bubbleOutlineColor As Color = Color.FromArgb(17, 17, 17)
    ''' <summary>
    ''' Written unscaled as the SVG stroke-width, so the value is in millimeters on the page.
    ''' </summary>
    Private _bubbleOutlineThicknessMm As Decimal = 0.42D
    Private _sheetTextColor As Color = Color.FromArgb(17, 17, 17)
    ''' <summary>
    ''' CSS font weight from 100 to 900 in steps of 100, matching the combo box item at index
    ''' (weight / 100) - 1.
    ''' </summary>
    Private _sheetTextWeight As Integer = 600
    ''' <summary>
    ''' The four geometry fields hold only values that passed ValidateGridGeometry, and
    ''' RestoreGeometryControls copies them back into the controls when a request fails. The
    ''' defaults give an answer block of 83.7 by 87.2 mm.
    ''' </summary>
    Private _bubbleDiameterMm As Decimal = 8.2D
    Private _bubbleGapMm As Decimal = 5.3D
    Private _bubbleColumnCount As Integer = 4
    Private _bubbleRowCount As Integer = 5
    ''' <summary>
    ''' Set while RestoreGeometryControls writes the controls, so the ValueChanged events it raises
    ''' do not validate and rebuild again.
    ''' </summary>
    Private _isRestoringGeometryControls As Boolean

#End Region

#Region "User interface"

    ''' <summary>
    ''' WebView2 startup does not happen here; it waits for the Shown event, after all controls
    ''' exist.
    ''' </summary>
    Public Sub New()
        ConfigureForm()
        InitializeUserInterface()
    End Sub

    Private Sub ConfigureForm()
        Text = "OMR SVG Quality Test"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1000, 700)
        BackColor = Color.FromArgb(196, 196, 196)
        AutoScaleMode = AutoScaleMode.Dpi
    End Sub

    ''' <summary>
    ''' Lays out and wires the toolbar and the preview. Every control receives its starting value
    ''' before its handler is attached, so no change handler runs during construction.
    ''' </summary>
    Private Sub InitializeUserInterface()
        PanelTopToolbar.Name = "PanelTopToolbar"
        PanelTopToolbar.Dock = DockStyle.Top
        PanelTopToolbar.Height = ToolbarHeight
        PanelTopToolbar.BackColor = Color.FromArgb(245, 245, 245)
        PanelTopToolbar.Padding = New Padding(12, 8, 12, 8)

        LabelZoomTitle.Name = "LabelZoomTitle"
        LabelZoomTitle.AutoSize = False
        LabelZoomTitle.Text = "Zoom"
        LabelZoomTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelZoomTitle.Location = New Point(14, 12)
        LabelZoomTitle.Size = New Size(48, 30)
        LabelZoomTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        TrackBarZoom.Name = "TrackBarZoom"
        TrackBarZoom.Minimum = MinimumZoomPercent
        TrackBarZoom.Maximum = MaximumZoomPercent
        ' Assigned before the handler is added, so ApplyCurrentZoom is not called here;
        ' InitializeWebViewAsync applies the value once the WebView is ready.
        TrackBarZoom.Value = DefaultZoomPercent
        TrackBarZoom.SmallChange = 10
        TrackBarZoom.LargeChange = 25
        TrackBarZoom.TickFrequency = 25
        TrackBarZoom.AutoSize = False
        TrackBarZoom.Location = New Point(62, 10)
        TrackBarZoom.Size = New Size(260, 34)
        AddHandler TrackBarZoom.ValueChanged, AddressOf TrackBarZoom_ValueChanged

        LabelZoomValue.Name = "LabelZoomValue"
        LabelZoomValue.AutoSize = False
        LabelZoomValue.Text = $"{DefaultZoomPercent}%"
        LabelZoomValue.TextAlign = ContentAlignment.MiddleCenter
        LabelZoomValue.Location = New Point(326, 12)
        LabelZoomValue.Size = New Size(62, 30)
        LabelZoomValue.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)

        ButtonReloadPreview.Name = "ButtonReloadPreview"
        ButtonReloadPreview.Text = "Reload SVG"
        ButtonReloadPreview.Location = New Point(404, 10)
        ButtonReloadPreview.Size = New Size(112, 34)
        ButtonReloadPreview.UseVisualStyleBackColor = True
        AddHandler ButtonReloadPreview.Click, AddressOf ButtonReloadPreview_Click

        ButtonExportPdf.Name = "ButtonExportPdf"
        ButtonExportPdf.Text = "Export PDF"
        ButtonExportPdf.Location = New Point(526, 10)
        ButtonExportPdf.Size = New Size(112, 34)
        ' Stays disabled until InitializeWebViewAsync succeeds, since export prints from the live
        ' WebView page.
        ButtonExportPdf.Enabled = False
        ButtonExportPdf.UseVisualStyleBackColor = True
        AddHandler ButtonExportPdf.Click, AddressOf ButtonExportPdf_Click

        LabelStatus.Name = "LabelStatus"
        LabelStatus.AutoEllipsis = True
        LabelStatus.Text = "Initializing WebView2..."
        LabelStatus.TextAlign = ContentAlignment.MiddleLeft
        LabelStatus.Location = New Point(654, 12)
        LabelStatus.Size = New Size(500, 30)
        ' Anchored on both sides so the label widens with the form; AutoEllipsis cuts long
        ' messages with an ellipsis.
        LabelStatus.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LabelStatus.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)

        LabelBubbleColorTitle.Name = "LabelBubbleColorTitle"
        LabelBubbleColorTitle.AutoSize = False
        LabelBubbleColorTitle.Text = "Bubble color"
        LabelBubbleColorTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleColorTitle.Location = New Point(14, 56)
        LabelBubbleColorTitle.Size = New Size(86, 28)
        LabelBubbleColorTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ButtonBubbleColor.Name = "ButtonBubbleColor"
        ' The swatch button shows the color as its own background and as hex text, with black or
        ' white lettering chosen for contrast; UpdateColorButton repeats the same three settings
        ' after each change.
        ButtonBubbleColor.Text = ColorToCssHex(_bubbleOutlineColor)
        ButtonBubbleColor.Location = New Point(102, 54)
        ButtonBubbleColor.Size = New Size(92, 30)
        ButtonBubbleColor.FlatStyle = FlatStyle.Flat
        ButtonBubbleColor.FlatAppearance.BorderColor = Color.FromArgb(120, 120, 120)
        ButtonBubbleColor.BackColor = _bubbleOutlineColor
        ButtonBubbleColor.ForeColor = GetContrastingTextColor(_bubbleOutlineColor)
        AddHandler ButtonBubbleColor.Click, AddressOf ButtonBubbleColor_Click

        LabelBubbleThicknessTitle.Name = "LabelBubbleThicknessTitle"
        LabelBubbleThicknessTitle.AutoSize = False
        LabelBubbleThicknessTitle.Text = "Thickness"
        LabelBubbleThicknessTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleThicknessTitle.Location = New Point(210, 56)
        LabelBubbleThicknessTitle.Size = New Size(72, 28)
        LabelBubbleThicknessTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        NumericBubbleThickness.Name = "NumericBubbleThickness"
        NumericBubbleThickness.DecimalPlaces = 2
        NumericBubbleThickness.Minimum = 0.1D
        NumericBubbleThickness.Maximum = 2.0D
        NumericBubbleThickness.Increment = 0.05D
        ' Assigning from the field keeps control and field in step; the 0.42 default lies inside
        ' the 0.1 to 2.0 range, which NumericUpDown requires.
        NumericBubbleThickness.Value = _bubbleOutlineThicknessMm
        NumericBubbleThickness.Location = New Point(284, 57)
        NumericBubbleThickness.Size = New Size(74, 27)
        NumericBubbleThickness.TextAlign = HorizontalAlignment.Center
        AddHandler NumericBubbleThickness.ValueChanged, AddressOf NumericBubbleThickness_ValueChanged

        LabelTextColorTitle.Name = "LabelTextColorTitle"
        LabelTextColorTitle.AutoSize = False
        LabelTextColorTitle.Text = "Text color"
        LabelTextColorTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelTextColorTitle.Location = New Point(382, 56)
        LabelTextColorTitle.Size = New Size(70, 28)
        LabelTextColorTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ButtonTextColor.Name = "ButtonTextColor"
        ButtonTextColor.Text = ColorToCssHex(_sheetTextColor)
        ButtonTextColor.Location = New Point(454, 54)
        ButtonTextColor.Size = New Size(92, 30)
        ButtonTextColor.FlatStyle = FlatStyle.Flat
        ButtonTextColor.FlatAppearance.BorderColor = Color.FromArgb(120, 120, 120)
        ButtonTextColor.BackColor = _sheetTextColor
        ButtonTextColor.ForeColor = GetContrastingTextColor(_sheetTextColor)
        AddHandler ButtonTextColor.Click, AddressOf ButtonTextColor_Click

        LabelTextWeightTitle.Name = "LabelTextWeightTitle"
        LabelTextWeightTitle.AutoSize = False
        LabelTextWeightTitle.Text = "Text weight"
        LabelTextWeightTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelTextWeightTitle.Location = New Point(562, 56)
        LabelTextWeightTitle.Size = New Size(82, 28)
        LabelTextWeightTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ComboBoxTextWeight.Name = "ComboBoxTextWeight"
        ComboBoxTextWeight.DropDownStyle = ComboBoxStyle.DropDownList
        ComboBoxTextWeight.Location = New Point(646, 56)
        ComboBoxTextWeight.Size = New Size(150, 28)
        ComboBoxTextWeight.Items.AddRange(New Object() {
            "100 - Thin",
            "200 - Extra Light",
            "300 - Light",
            "400 - Regular",
            "500 - Medium",
            "600 - SemiBold",
            "700 - Bold",
            "800 - Extra Bold",
            "900 - Black"
        })
        ' Index 5 is the "600 - SemiBold" item, matching the default _sheetTextWeight. It is set
        ' before the handler is attached, so no rebuild happens here.
        ComboBoxTextWeight.SelectedIndex = 5
        AddHandler ComboBoxTextWeight.SelectedIndexChanged, AddressOf ComboBoxTextWeight_SelectedIndexChanged

        LabelBubbleDiameterTitle.Name = "LabelBubbleDiameterTitle"
        LabelBubbleDiameterTitle.AutoSize = False
        LabelBubbleDiameterTitle.Text = "Diameter mm"
        LabelBubbleDiameterTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleDiameterTitle.Location = New Point(14, 98)
        LabelBubbleDiameterTitle.Size = New Size(90, 28)
        LabelBubbleDiameterTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        ' The diameter, gap, column and row controls share GeometryControl_ValueChanged, which
        ' checks all four together against the A4 answer area.
        NumericBubbleDiameter.Name = "NumericBubbleDiameter"
        NumericBubbleDiameter.DecimalPlaces = 1
        NumericBubbleDiameter.Minimum = 2.0D
        NumericBubbleDiameter.Maximum = 15.0D
        NumericBubbleDiameter.Increment = 0.2D
        NumericBubbleDiameter.Value = _bubbleDiameterMm
        NumericBubbleDiameter.Location = New Point(106, 98)
        NumericBubbleDiameter.Size = New Size(72, 27)
        NumericBubbleDiameter.TextAlign = HorizontalAlignment.Center
        AddHandler NumericBubbleDiameter.ValueChanged, AddressOf GeometryControl_ValueChanged

        LabelBubbleGapTitle.Name = "LabelBubbleGapTitle"
        LabelBubbleGapTitle.AutoSize = False
        LabelBubbleGapTitle.Text = "Gap H/V mm"
        LabelBubbleGapTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleGapTitle.Location = New Point(198, 98)
        LabelBubbleGapTitle.Size = New Size(88, 28)
        LabelBubbleGapTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        NumericBubbleGap.Name = "NumericBubbleGap"
        NumericBubbleGap.DecimalPlaces = 1
        NumericBubbleGap.Minimum = 0.0D
        NumericBubbleGap.Maximum = 20.0D
        NumericBubbleGap.Increment = 0.2D
        NumericBubbleGap.Value = _bubbleGapMm
        NumericBubbleGap.Location = New Point(288, 98)
        NumericBubbleGap.Size = New Size(72, 27)
        NumericBubbleGap.TextAlign = HorizontalAlignment.Center
        AddHandler NumericBubbleGap.ValueChanged, AddressOf GeometryControl_ValueChanged

        LabelBubbleColumnsTitle.Name = "LabelBubbleColumnsTitle"
        LabelBubbleColumnsTitle.AutoSize = False
        LabelBubbleColumnsTitle.Text = "Columns"
        LabelBubbleColumnsTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleColumnsTitle.Location = New Point(382, 98)
        LabelBubbleColumnsTitle.Size = New Size(64, 28)
        LabelBubbleColumnsTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        NumericBubbleColumns.Name = "NumericBubbleColumns"
        NumericBubbleColumns.DecimalPlaces = 0
        NumericBubbleColumns.Minimum = 1D
        ' At 20 columns, GetOptionLabel produces option letters A through T.
        NumericBubbleColumns.Maximum = 20D
        NumericBubbleColumns.Increment = 1D
        NumericBubbleColumns.Value = CDec(_bubbleColumnCount)
        NumericBubbleColumns.Location = New Point(448, 98)
        NumericBubbleColumns.Size = New Size(62, 27)
        NumericBubbleColumns.TextAlign = HorizontalAlignment.Center
        AddHandler NumericBubbleColumns.ValueChanged, AddressOf GeometryControl_ValueChanged

        LabelBubbleRowsTitle.Name = "LabelBubbleRowsTitle"
        LabelBubbleRowsTitle.AutoSize = False
        LabelBubbleRowsTitle.Text = "Rows"
        LabelBubbleRowsTitle.TextAlign = ContentAlignment.MiddleLeft
        LabelBubbleRowsTitle.Location = New Point(532, 98)
        LabelBubbleRowsTitle.Size = New Size(44, 28)
        LabelBubbleRowsTitle.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)

        NumericBubbleRows.Name = "NumericBubbleRows"
        NumericBubbleRows.DecimalPlaces = 0
        NumericBubbleRows.Minimum = 1D
        NumericBubbleRows.Maximum = 30D
        NumericBubbleRows.Increment = 1D
        NumericBubbleRows.Value = CDec(_bubbleRowCount)
        NumericBubbleRows.Location = New Point(578, 98)
        NumericBubbleRows.Size = New Size(62, 27)
        NumericBubbleRows.TextAlign = HorizontalAlignment.Center
        AddHandler NumericBubbleRows.ValueChanged, AddressOf GeometryControl_ValueChanged

        WebView2Preview.Name = "WebView2Preview"
        ' Fills whatever space the Top-docked toolbar leaves free.
        WebView2Preview.Dock = DockStyle.Fill
        WebView2Preview.DefaultBackgroundColor = Color.FromArgb(196, 196, 196)
        WebView2Preview.AllowExternalDrop = False

        PanelTopToolbar.Controls.Add(LabelZoomTitle)
        PanelTopToolbar.Controls.Add(TrackBarZoom)
        PanelTopToolbar.Controls.Add(LabelZoomValue)
        PanelTopToolbar.Controls.Add(ButtonReloadPreview)
        PanelTopToolbar.Controls.Add(ButtonExportPdf)
        PanelTopToolbar.Controls.Add(LabelStatus)
        PanelTopToolbar.Controls.Add(LabelBubbleColorTitle)
        PanelTopToolbar.Controls.Add(ButtonBubbleColor)
        PanelTopToolbar.Controls.Add(LabelBubbleThicknessTitle)
        PanelTopToolbar.Controls.Add(NumericBubbleThickness)
        PanelTopToolbar.Controls.Add(LabelTextColorTitle)
        PanelTopToolbar.Controls.Add(ButtonTextColor)
        PanelTopToolbar.Controls.Add(LabelTextWeightTitle)
        PanelTopToolbar.Controls.Add(ComboBoxTextWeight)
        PanelTopToolbar.Controls.Add(LabelBubbleDiameterTitle)
        PanelTopToolbar.Controls.Add(NumericBubbleDiameter)
        PanelTopToolbar.Controls.Add(LabelBubbleGapTitle)
        PanelTopToolbar.Controls.Add(NumericBubbleGap)
        PanelTopToolbar.Controls.Add(LabelBubbleColumnsTitle)
        PanelTopToolbar.Controls.Add(NumericBubbleColumns)
        PanelTopToolbar.Controls.Add(LabelBubbleRowsTitle)
        PanelTopToolbar.Controls.Add(NumericBubbleRows)

        ' The Fill control is added before the Top-docked panel so docking reserves the toolbar
        ' strip first and the preview takes only the space below it.
        Controls.Add(WebView2Preview)
        Controls.Add(PanelTopToolbar)
    End Sub

#End Region

#Region "WebView preview"

    ''' <summary>
    ''' Rebuilds the page from the current fields and replaces the WebView content; every setting
    ''' change goes through here. Before the WebView is ready it does nothing, and the stored fields
    ''' appear on the first load from InitializeWebViewAsync.
    ''' </summary>
    Private Sub LoadSvgPreview()
        If Not _isWebViewReady OrElse WebView2Preview.CoreWebView2 Is Nothing Then
            Return
        End If

        Dim htmlDocument As String = BuildHtmlDocument()

        ' A full navigation discards the page's script state. Selected bubbles come back only
        ' through the "selected" class that BuildHtmlDocument writes from _selectedAnswers.
        WebView2Preview.NavigateToString(htmlDocument)
    End Sub

    ''' <summary>
    ''' Keeps the percent label current even before the WebView is ready. The zoom factor itself is
    ''' set only once the WebView is ready, as the integer percent divided by 100, for example 150
    ''' to 1.5.
    ''' </summary>
    Private Sub ApplyCurrentZoom()
        LabelZoomValue.Text = $"{TrackBarZoom.Value}%"

        If _isWebViewReady Then
            WebView2Preview.ZoomFactor = TrackBarZoom.Value / 100.0R
        End If
    End Sub

    Private Sub TrackBarZoom_ValueChanged(sender As Object, e As EventArgs)
        ApplyCurrentZoom()
    End Sub

    Private Sub ButtonReloadPreview_Click(sender As Object, e As EventArgs)
        ' Cleared before reloading, so the rebuilt page shows no selected bubbles.
        _selectedAnswers.Clear()
        LoadSvgPreview()
        LabelStatus.Text = "SVG document reloaded."
    End Sub

    ''' <summary>
    ''' Only an OK result changes the color; Cancel leaves the field, the button and the page
    ''' untouched.
    ''' </summary>
    Private Sub ButtonBubbleColor_Click(sender As Object, e As EventArgs)
        Using colorDialog As New ColorDialog()
            colorDialog.Color = _bubbleOutlineColor
            colorDialog.FullOpen = True

            If colorDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            _bubbleOutlineColor = colorDialog.Color
            UpdateColorButton(ButtonBubbleColor, _bubbleOutlineColor)
            LoadSvgPreview()
            ' Resets the status color, which GeometryControl_ValueChanged may have left red after
            ' a rejected grid.
            LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)
            LabelStatus.Text = $"Bubble outline color changed to {ColorToCssHex(_bubbleOutlineColor)}."
        End Using
    End Sub

    ''' <summary>
    ''' Every step of the spinner rebuilds and reloads the whole page.
    ''' </summary>
    Private Sub NumericBubbleThickness_ValueChanged(sender As Object, e As EventArgs)
        _bubbleOutlineThicknessMm = NumericBubbleThickness.Value
        LoadSvgPreview()
        LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)
        LabelStatus.Text = $"Bubble outline thickness changed to {_bubbleOutlineThicknessMm.ToString("0.00")} mm."
    End Sub

    Private Sub ButtonTextColor_Click(sender As Object, e As EventArgs)
        Using colorDialog As New ColorDialog()
            colorDialog.Color = _sheetTextColor
            colorDialog.FullOpen = True

            If colorDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            _sheetTextColor = colorDialog.Color
            UpdateColorButton(ButtonTextColor, _sheetTextColor)
            LoadSvgPreview()
            LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)
            LabelStatus.Text = $"Text color changed to {ColorToCssHex(_sheetTextColor)}."
        End Using
    End Sub

    Private Sub ComboBoxTextWeight_SelectedIndexChanged(sender As Object, e As EventArgs)
        If ComboBoxTextWeight.SelectedIndex >= 0 Then
            ' Index 0 maps to weight 100 and index 5 to 600, so the item list must stay in
            ' 100-to-900 order.
            _sheetTextWeight = (ComboBoxTextWeight.SelectedIndex + 1) * 100
            LoadSvgPreview()
            LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)
            LabelStatus.Text = $"Text weight changed to {_sheetTextWeight.ToString()}."
        End If
    End Sub

    ''' <summary>
    ''' Shared by the four geometry controls. The new value of one control is validated together
    ''' with the current values of the other three. On rejection, all four controls go back to the
    ''' last accepted values and the red status names the measure that failed.
    ''' </summary>
    Private Sub GeometryControl_ValueChanged(sender As Object, e As EventArgs)
        If _isRestoringGeometryControls Then
            Return
        End If

        Dim requestedDiameterMm As Decimal = NumericBubbleDiameter.Value
        Dim requestedGapMm As Decimal = NumericBubbleGap.Value
        Dim requestedColumnCount As Integer = Decimal.ToInt32(NumericBubbleColumns.Value)
        Dim requestedRowCount As Integer = Decimal.ToInt32(NumericBubbleRows.Value)
        Dim validationMessage As String = String.Empty

        If Not ValidateGridGeometry(requestedDiameterMm, requestedGapMm, requestedColumnCount, requestedRowCount, validationMessage) Then
            ' Writing the old values raises ValueChanged again; the restoring flag makes those
            ' nested calls return at once.
            RestoreGeometryControls()
            LabelStatus.ForeColor = Color.Firebrick
            LabelStatus.Text = validationMessage
            Return
        End If

        _bubbleDiameterMm = requestedDiameterMm
        _bubbleGapMm = requestedGapMm
        _bubbleColumnCount = requestedColumnCount
        _bubbleRowCount = requestedRowCount
        ' Pruned before reloading, so answers to removed rows or option letters are not written
        ' into the new page.
        PruneSelectedAnswers()
        LoadSvgPreview()
        LabelStatus.ForeColor = Color.FromArgb(60, 60, 60)
        LabelStatus.Text = $"Grid changed: {_bubbleRowCount.ToString()} rows × {_bubbleColumnCount.ToString()} columns, diameter {_bubbleDiameterMm.ToString("0.0")} mm, equal gap {_bubbleGapMm.ToString("0.0")} mm."
    End Sub

    ''' <summary>
    ''' Computes the answer block's outer size exactly as BuildHtmlDocument does and rejects it when
    ''' it exceeds either maximum. Width is checked first, so only one message is reported. Example:
    ''' 20 columns of 8.2 mm with a 5.3 mm gap need 20*8.2 + 19*5.3 = 264.7 mm of grid. Adding 35 mm
    ''' of padding and number area gives 299.7 mm, above 180.
    ''' </summary>
    Private Shared Function ValidateGridGeometry(diameterMm As Decimal, gapMm As Decimal, columnCount As Integer, rowCount As Integer, ByRef validationMessage As String) As Boolean
        Dim diameter As Double = Convert.ToDouble(diameterMm)
        Dim gap As Double = Convert.ToDouble(gapMm)

        ' n bubbles have n - 1 gaps; Math.Max keeps a zero count from subtracting a gap.
        Dim gridWidthMm As Double = columnCount * diameter + Math.Max(0, columnCount - 1) * gap
        Dim gridHeightMm As Double = rowCount * diameter + Math.Max(0, rowCount - 1) * gap
        ' Two side paddings (16 mm), the number column (14 mm) and its gap (5 mm) add 35 mm to the
        ' grid width.
        Dim blockWidthMm As Double = AnswerBlockHorizontalPaddingMm * 2.0R + QuestionNumberAreaWidthMm + QuestionNumberToGridGapMm + gridWidthMm
        Dim blockHeightMm As Double = AnswerBlockTitleHeightMm + gridHeightMm + AnswerBlockBottomPaddingMm

        If blockWidthMm > MaximumAnswerBlockWidthMm Then
            validationMessage = $"The requested columns, diameter, and gap need {blockWidthMm.ToString("0.0")} mm, but the A4 answer area allows {MaximumAnswerBlockWidthMm.ToString("0.0")} mm."
            Return False
        End If

        If blockHeightMm > MaximumAnswerBlockHeightMm Then
            validationMessage = $"The requested rows, diameter, and gap need {blockHeightMm.ToString("0.0")} mm, but the A4 answer area allows {MaximumAnswerBlockHeightMm.ToString("0.0")} mm."
            Return False
        End If

        ' Set on every path, so the caller always receives a defined message.
        validationMessage = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' Writes the last accepted geometry back into the controls. The values came from those same
    ''' controls, so they stay within each control's Minimum and Maximum. Finally clears the flag
    ''' even if a write throws.
    ''' </summary>
    Private Sub RestoreGeometryControls()
        _isRestoringGeometryControls = True
        Try
            NumericBubbleDiameter.Value = _bubbleDiameterMm
            NumericBubbleGap.Value = _bubbleGapMm
            NumericBubbleColumns.Value = CDec(_bubbleColumnCount)
            NumericBubbleRows.Value = CDec(_bubbleRowCount)
        Finally
            _isRestoringGeometryControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Drops answers that the current grid can no longer show: questions numbered above the row
    ''' count, and letters beyond the column count. Example: going from 4 to 3 columns removes every
    ''' "D" answer; going from 5 to 4 rows removes question 5.
    ''' </summary>
    Private Sub PruneSelectedAnswers()
        Dim validOptions As New HashSet(Of String)(StringComparer.Ordinal)
        For optionIndex As Integer = 0 To _bubbleColumnCount - 1
            validOptions.Add(GetOptionLabel(optionIndex))
        Next

        ' Keys are collected first and removed afterwards, because a Dictionary cannot be changed
        ' while it is being enumerated.
        Dim invalidQuestions As New List(Of Integer)()
        For Each selectedAnswer In _selectedAnswers
            If selectedAnswer.Key > _bubbleRowCount OrElse Not validOptions.Contains(selectedAnswer.Value) Then
                invalidQuestions.Add(selectedAnswer.Key)
            End If
        Next

        For Each invalidQuestion In invalidQuestions
            _selectedAnswers.Remove(invalidQuestion)
        Next
    End Sub

    ''' <summary>
    ''' Maps a zero-based column index to a capital letter: 0 gives "A", 3 gives "D", and 19, the
    ''' last index with 20 columns, gives "T".
    ''' </summary>
    Private Shared Function GetOptionLabel(optionIndex As Integer) As String
        Return ChrW(65 + optionIndex).ToString()
    End Function

    ''' <summary>
    ''' Receives the string posted by the page script, for example "answer|3|B", and records option
    ''' B for question 3. Messages are ignored unless they split into exactly three parts, start
    ''' with "answer" and carry an integer question. A later message for the same question
    ''' overwrites the earlier one.
    ''' </summary>
    Private Sub CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim parts As String() = e.TryGetWebMessageAsString().Split("|"c)

        Dim questionNumber As Integer
        If parts.Length = 3 AndAlso
           String.Equals(parts(0), "answer", StringComparison.Ordinal) AndAlso
           Integer.TryParse(parts(1), questionNumber) Then

            Dim selectedOption As String = parts(2)
            ' A stored entry affects output only when a bubble with that question and letter
            ' exists; PruneSelectedAnswers filters entries on the next geometry change.
            _selectedAnswers(questionNumber) = selectedOption
            LabelStatus.Text = $"Question {questionNumber.ToString()} selected option {selectedOption}."
        End If
    End Sub

    ''' <summary>
    ''' Produces a complete HTML page with one inline SVG sized to an A4 sheet, plus a small click
    ''' script. Coordinates are computed in millimeters from the geometry fields and written through
    ''' FormatSvgNumber. With the defaults, the block is 83.7 mm wide with its left edge at 63.15,
    ''' the first bubble center is at (94.25, 93.1), and the row and column pitch is 13.5 mm.
    ''' </summary>
    Private Function BuildHtmlDocument() As String
        ' Initial capacity only; the builder grows as needed for large grids.
        Dim document As New StringBuilder(24000)

        Dim bubbleDiameterMm As Double = Convert.ToDouble(_bubbleDiameterMm)
        Dim bubbleRadiusMm As Double = bubbleDiameterMm / 2.0R
        Dim bubbleGapMm As Double = Convert.ToDouble(_bubbleGapMm)
        ' One gap is used both across and down, so columns and rows share the same pitch.
        Dim bubblePitchMm As Double = bubbleDiameterMm + bubbleGapMm

        Dim gridWidthMm As Double = _bubbleColumnCount * bubbleDiameterMm + Math.Max(0, _bubbleColumnCount - 1) * bubbleGapMm
        Dim gridHeightMm As Double = _bubbleRowCount * bubbleDiameterMm + Math.Max(0, _bubbleRowCount - 1) * bubbleGapMm
        Dim answerBlockWidthMm As Double = AnswerBlockHorizontalPaddingMm * 2.0R + QuestionNumberAreaWidthMm + QuestionNumberToGridGapMm + gridWidthMm
        Dim answerBlockHeightMm As Double = AnswerBlockTitleHeightMm + gridHeightMm + AnswerBlockBottomPaddingMm
        ' Centers the block on the 210 mm width. ValidateGridGeometry keeps the width at most 180,
        ' so the left edge is never below 15.
        Dim answerBlockLeftMm As Double = (210.0R - answerBlockWidthMm) / 2.0R
        ' Skips the left padding, the question-number column and its gap; with the defaults, (210
        ' - 83.7)/2 + 8 + 14 + 5 = 90.15.
        Dim firstBubbleLeftMm As Double = answerBlockLeftMm + AnswerBlockHorizontalPaddingMm + QuestionNumberAreaWidthMm + QuestionNumberToGridGapMm
        ' The first row center sits one radius below the title band: 72 + 17 + 4.1 = 93.1 by
        ' default.
        Dim firstBubbleCenterYMm As Double = AnswerBlockTopMm + AnswerBlockTitleHeightMm + bubbleRadiusMm
        ' Right edge for the right-aligned question numbers, 5 mm left of the grid; 85.15 with the
        ' defaults.
        Dim questionNumberRightMm As Double = firstBubbleLeftMm - QuestionNumberToGridGapMm
        ' Letter size scales with the bubble but is clamped: 8.2 * 0.34 = 2.788 by default. A 2 mm
        ' bubble gives 0.68, raised to 1.4; a 15 mm bubble gives 5.1, cut to 4.
        Dim bubbleLabelFontMm As Double = Math.Max(1.4R, Math.Min(4.0R, bubbleDiameterMm * 0.34R))
        ' The same clamping applies to the row numbers: 8.2 * 0.42 = 3.444, kept between 2.1 and
        ' 3.6.
        Dim questionNumberFontMm As Double = Math.Max(2.1R, Math.Min(3.6R, bubbleDiameterMm * 0.42R))

        document.AppendLine("<!DOCTYPE html>")
        document.AppendLine("<html lang='en'>")
        document.AppendLine("<head>")
        document.AppendLine("<meta charset='utf-8'>")
        document.AppendLine("<meta name='viewport' content='width=device-width, initial-scale=1'>")
        document.AppendLine("<style>")
        ' Zero page margin and an A4 page size match the printed page to the 210 by 297 mm paper
        ' div.
        document.AppendLine("  @page { size: A4 portrait; margin: 0; }")
        document.AppendLine("  html, body { margin: 0; min-height: 100%; background: #c4c4c4; }")
        document.AppendLine("  body { display: flex; justify-content: center; align-items: flex-start; padding: 24px; box-sizing: border-box; }")
        document.AppendLine("  .paper { width: 210mm; height: 297mm; background: #ffffff; box-shadow: 0 2px 8px rgba(0,0,0,.28); flex: 0 0 auto; }")
        document.AppendLine("  svg { display: block; width: 210mm; height: 297mm; shape-rendering: geometricPrecision; text-rendering: geometricPrecision; }")
        ' Author CSS outranks SVG presentation attributes, so this fill and weight replace the
        ' font-weight attributes of 700 and 600 on the header and number texts. Only their
        ' font-size attributes still take effect.
        document.AppendLine("  text { font-family: 'Segoe UI', Arial, sans-serif; fill: " & ColorToCssHex(_sheetTextColor) & "; font-weight: " & _sheetTextWeight.ToString() & " !important; }")
        document.AppendLine("  .option { cursor: pointer; }")
        ' The unitless stroke width and the px font size are SVG user units, which the viewBox
        ' makes equal to millimeters.
        document.AppendLine("  .option circle { fill: #ffffff; stroke: " & ColorToCssHex(_bubbleOutlineColor) & "; stroke-width: " & FormatSvgNumber(Convert.ToDouble(_bubbleOutlineThicknessMm)) & "; }")
        ' pointer-events none lets a click on the letter reach the circle below it, so the whole
        ' bubble is clickable.
        document.AppendLine("  .option text { fill: " & ColorToCssHex(_sheetTextColor) & "; font-size: " & FormatSvgNumber(bubbleLabelFontMm) & "px; font-weight: " & _sheetTextWeight.ToString() & " !important; pointer-events: none; }")
        ' A selected bubble is filled solid in the outline color, and the next rule turns its
        ' letter white.
        document.AppendLine("  .option.selected circle { fill: " & ColorToCssHex(_bubbleOutlineColor) & "; stroke: " & ColorToCssHex(_bubbleOutlineColor) & "; }")
        document.AppendLine("  .option.selected text { fill: #ffffff !important; }")
        ' In print, the grey backdrop, body padding and shadow are removed so the sheet lands at
        ' the page origin.
        document.AppendLine("  @media print {")
        document.AppendLine("    html, body { width: 210mm; height: 297mm; background: #ffffff; padding: 0; }")
        document.AppendLine("    .paper { box-shadow: none; }")
        document.AppendLine("  }")
        document.AppendLine("</style>")
        document.AppendLine("</head>")
        document.AppendLine("<body>")
        document.AppendLine("<div class='paper'>")
        ' A viewBox of 210 by 297 drawn at 210mm by 297mm makes one user unit equal one millimeter
        ' at any zoom.
        document.AppendLine("<svg id='omrSheet' xmlns='http://www.w3.org/2000/svg' viewBox='0 0 210 297' role='img' aria-label='OMR answer sheet quality test'>")
        document.AppendLine("<rect x='0' y='0' width='210' height='297' fill='#ffffff'/>")
        ' The four L-shaped corner marks have 7 mm arms and sit 8 mm from each page edge.
        document.AppendLine("<path d='M8 15 V8 H15' fill='none' stroke='#000' stroke-width='1.15'/>")
        document.AppendLine("<path d='M195 8 H202 V15' fill='none' stroke='#000' stroke-width='1.15'/>")
        document.AppendLine("<path d='M8 282 V289 H15' fill='none' stroke='#000' stroke-width='1.15'/>")
        document.AppendLine("<path d='M195 289 H202 V282' fill='none' stroke='#000' stroke-width='1.15'/>")
        ' Fixed header box for the sheet title and the School, Subject, Student, Student ID and
        ' Class fields; it spans y 15 to 60, above the answer block top at 72.
        document.AppendLine("<rect x='15' y='15' width='180' height='45' rx='0.8' fill='#fff' stroke='#111' stroke-width='.45'/>")
        document.AppendLine("<text x='105' y='22.5' text-anchor='middle' dominant-baseline='middle' font-size='4.2' font-weight='700'>OMR ANSWER SHEET</text>")
        document.AppendLine("<rect x='18' y='27' width='84' height='12' fill='#fff' stroke='#444' stroke-width='.32'/>")
        document.AppendLine("<rect x='108' y='27' width='84' height='12' fill='#fff' stroke='#444' stroke-width='.32'/>")
        document.AppendLine("<text x='21' y='33' dominant-baseline='middle' font-size='2.7' font-weight='600'>School:</text>")
        document.AppendLine("<text x='111' y='33' dominant-baseline='middle' font-size='2.7' font-weight='600'>Subject:</text>")
        document.AppendLine("<rect x='18' y='42' width='84' height='12' fill='#fff' stroke='#444' stroke-width='.32'/>")
        document.AppendLine("<rect x='108' y='42' width='50' height='12' fill='#fff' stroke='#444' stroke-width='.32'/>")
        document.AppendLine("<rect x='161' y='42' width='31' height='12' fill='#fff' stroke='#444' stroke-width='.32'/>")
        document.AppendLine("<text x='21' y='48' dominant-baseline='middle' font-size='2.7' font-weight='600'>Student:</text>")
        document.AppendLine("<text x='111' y='48' dominant-baseline='middle' font-size='2.7' font-weight='600'>Student ID:</text>")
        document.AppendLine("<text x='164' y='48' dominant-baseline='middle' font-size='2.7' font-weight='600'>Class:</text>")
        ' Answer block outline, recomputed from the current geometry on every rebuild.
        document.AppendLine($"<rect x='{FormatSvgNumber(answerBlockLeftMm)}' y='{FormatSvgNumber(AnswerBlockTopMm)}' width='{FormatSvgNumber(answerBlockWidthMm)}' height='{FormatSvgNumber(answerBlockHeightMm)}' rx='1' fill='#fff' stroke='#111' stroke-width='.45'/>")
        ' The title and the rule use fixed y positions of 78 and 84, both inside the 17 mm title
        ' band that starts at 72.
        document.AppendLine($"<text x='105' y='{FormatSvgNumber(78.0R)}' text-anchor='middle' dominant-baseline='middle' font-size='3.4' font-weight='700'>QUALITY TEST — {_bubbleRowCount.ToString()} ROWS × {_bubbleColumnCount.ToString()} COLUMNS</text>")
        document.AppendLine($"<line x1='{FormatSvgNumber(answerBlockLeftMm + AnswerBlockHorizontalPaddingMm)}' y1='{FormatSvgNumber(84.0R)}' x2='{FormatSvgNumber(answerBlockLeftMm + answerBlockWidthMm - AnswerBlockHorizontalPaddingMm)}' y2='{FormatSvgNumber(84.0R)}' stroke='#888' stroke-width='.25'/>")

        ' Rows are numbered from 1 and double as question numbers, matching the keys of
        ' _selectedAnswers and the data-question attributes.
        For rowIndex As Integer = 1 To _bubbleRowCount
            Dim rowCenterYMm As Double = firstBubbleCenterYMm + (rowIndex - 1) * bubblePitchMm

            ' Separators go between rows only, halfway along the pitch; with the defaults, the
            ' first lies at 93.1 + 6.75 = 99.85, and the last row gets none.
            If rowIndex < _bubbleRowCount Then
                Dim rowSeparatorYMm As Double = rowCenterYMm + bubblePitchMm / 2.0R
                document.AppendLine($"<line x1='{FormatSvgNumber(answerBlockLeftMm + AnswerBlockHorizontalPaddingMm)}' y1='{FormatSvgNumber(rowSeparatorYMm)}' x2='{FormatSvgNumber(answerBlockLeftMm + answerBlockWidthMm - AnswerBlockHorizontalPaddingMm)}' y2='{FormatSvgNumber(rowSeparatorYMm)}' stroke='#d0d0d0' stroke-width='.22'/>")
            End If

            document.AppendLine($"<text x='{FormatSvgNumber(questionNumberRightMm)}' y='{FormatSvgNumber(rowCenterYMm)}' text-anchor='end' dominant-baseline='middle' font-size='{FormatSvgNumber(questionNumberFontMm)}' font-weight='700'>{rowIndex.ToString()}</text>")

            For optionIndex As Integer = 0 To _bubbleColumnCount - 1
                Dim bubbleCenterXMm As Double = firstBubbleLeftMm + bubbleRadiusMm + optionIndex * bubblePitchMm
                Dim optionLabel As String = GetOptionLabel(optionIndex)
                Dim optionClass As String = "option"
                Dim selectedAnswer As String = String.Empty
                ' A bubble is marked selected only when the stored letter equals this column's
                ' letter exactly.
                If _selectedAnswers.TryGetValue(rowIndex, selectedAnswer) AndAlso String.Equals(selectedAnswer, optionLabel, StringComparison.Ordinal) Then
                    optionClass &= " selected"
                End If

                ' data-question and data-option carry the values the script posts back when the
                ' group is clicked.
                document.AppendLine($"<g class='{optionClass}' data-question='{rowIndex.ToString()}' data-option='{optionLabel}'>")
                document.AppendLine($"  <circle cx='{FormatSvgNumber(bubbleCenterXMm)}' cy='{FormatSvgNumber(rowCenterYMm)}' r='{FormatSvgNumber(bubbleRadiusMm)}'/>")
                ' Every letter is placed 0.12 mm below the circle center.
                document.AppendLine($"  <text x='{FormatSvgNumber(bubbleCenterXMm)}' y='{FormatSvgNumber(rowCenterYMm + 0.12)}' text-anchor='middle' dominant-baseline='middle'>{optionLabel}</text>")
                document.AppendLine("</g>")
            Next
        Next

        document.AppendLine("</svg>")
        document.AppendLine("</div>")
        document.AppendLine("<script>")
        ' Keeps selection local to the page. Clicking a bubble clears the selected class from the
        ' other bubbles of the same question and marks the clicked one. Inside WebView2, it also
        ' posts "answer|question|option" to the host.
        document.AppendLine("(() => {")
        document.AppendLine("  const answers = new Map();")
        document.AppendLine("  document.querySelectorAll('.option').forEach(option => {")
        document.AppendLine("    option.addEventListener('click', () => {")
        document.AppendLine("      const question = option.dataset.question;")
        document.AppendLine("      const answer = option.dataset.option;")
        document.AppendLine("      document.querySelectorAll(`.option[data-question='${question}']`).forEach(item => item.classList.remove('selected'));")
        document.AppendLine("      option.classList.add('selected');")
        document.AppendLine("      answers.set(question, answer);")
        ' The guard lets the page run in an ordinary browser, which lacks the WebView2 messaging
        ' object.
        document.AppendLine("      if (window.chrome && window.chrome.webview) {")
        document.AppendLine("        window.chrome.webview.postMessage(`answer|${question}|${answer}`);")
        document.AppendLine("      }")
        document.AppendLine("    });")
        document.AppendLine("  });")
        document.AppendLine("})();")
        document.AppendLine("</script>")
        document.AppendLine("</body>")
        document.AppendLine("</html>")

        Return document.ToString()
    End Function

#End Region

#Region "PDF export"

    ''' <summary>
    ''' Shared by both color buttons after a dialog returns OK; it repeats the hex text, background
    ''' and contrast lettering set at startup.
    ''' </summary>
    Private Shared Sub UpdateColorButton(targetButton As Button, selectedColor As Color)
        targetButton.Text = ColorToCssHex(selectedColor)
        targetButton.BackColor = selectedColor
        targetButton.ForeColor = GetContrastingTextColor(selectedColor)
    End Sub

    ''' <summary>
    ''' Writes red, green and blue as two-digit uppercase hex and ignores alpha; the default (17,
    ''' 17, 17) becomes "#111111". Invariant culture keeps the format independent of the user's
    ''' locale.
    ''' </summary>
    Private Shared Function ColorToCssHex(value As Color) As String
        Return String.Format(CultureInfo.InvariantCulture, "#{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B)
    End Function

    ''' <summary>
    ''' Weighted brightness of the background on a 0 to 255 scale, with green counting most; 150 or
    ''' more gets black text. Example: (17, 17, 17) gives 17, so white; pure yellow (255, 255, 0)
    ''' gives about 226, so black.
    ''' </summary>
    Private Shared Function GetContrastingTextColor(backgroundColor As Color) As Color
        Dim brightness As Double = 0.299R * backgroundColor.R + 0.587R * backgroundColor.G + 0.114R * backgroundColor.B
        If brightness >= 150.0R Then
            Return Color.Black
        End If
        Return Color.White
    End Function

    ''' <summary>
    ''' Invariant culture guarantees a period as the decimal separator, which SVG and CSS require.
    ''' The format keeps at most three decimals and drops trailing zeros: 63.15 stays "63.15", 72
    ''' becomes "72", and 2.7884 becomes "2.788".
    ''' </summary>
    Private Shared Function FormatSvgNumber(value As Double) As String
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Startup waits for the Shown event. As an Async Sub, it returns to the message loop while the
    ''' WebView initializes, and InitializeWebViewAsync handles its own errors.
    ''' </summary>
    Private Async Sub FormSvgQualityTest_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Await InitializeWebViewAsync()
    End Sub

    Private Async Function InitializeWebViewAsync() As Task
        ' Prevents initialization from running a second time after it has succeeded.
        If _isWebViewReady Then
            Return
        End If

        Try
            ' After the await, the null check sends a missing CoreWebView2 down the same error
            ' path as an exception.
            Await OMRWebView2Runtime.EnsureReadyAsync(WebView2Preview)

            If WebView2Preview.CoreWebView2 Is Nothing Then
                Throw New InvalidOperationException("CoreWebView2 could not be initialized.")
            End If

            ' The built-in zoom control is disabled, so page zoom changes only through the slider
            ' and stays in step with its label. Context menus, developer tools and the status bar
            ' are also turned off.
            WebView2Preview.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
            WebView2Preview.CoreWebView2.Settings.AreDevToolsEnabled = False
            WebView2Preview.CoreWebView2.Settings.IsStatusBarEnabled = False
            WebView2Preview.CoreWebView2.Settings.IsZoomControlEnabled = False
            ' Attached once, because the ready guard above stops this code from running again
            ' after success.
            AddHandler WebView2Preview.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived

            ' The flag is set before ApplyCurrentZoom and LoadSvgPreview, both of which do nothing
            ' while it is False. This first load shows any settings changed while initialization
            ' was running.
            _isWebViewReady = True
            ButtonExportPdf.Enabled = True
            ApplyCurrentZoom()
            LoadSvgPreview()
            LabelStatus.Text = "SVG ready. Click a bubble, test 100% and 200%, then export PDF."
        Catch ex As Exception
            ' On failure, the form stays open with export disabled; settings still update the
            ' fields, but LoadSvgPreview stays idle.
            _isWebViewReady = False
            ButtonExportPdf.Enabled = False
            LabelStatus.Text = "WebView2 initialization failed."
            MessageBox.Show(Me, OMRMessageBoxText.F("M104", "WebView2 could not be initialized:\n\n{0}", ex.Message), OMRMessageBoxText.T("M105", "OMR SVG Quality Test"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' The checks run in order. First the license check: when TryBlockOperation returns True, a
    ''' notice is shown and nothing is exported. Next the WebView must be ready, and then the user
    ''' picks a path. The zoom is saved before printing and restored in Finally, whatever the
    ''' outcome.
    ''' </summary>
    Private Async Sub ButtonExportPdf_Click(sender As Object, e As EventArgs)
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.SvgQualityTestPdf") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If
        If Not _isWebViewReady OrElse WebView2Preview.CoreWebView2 Is Nothing Then
            Return
        End If

        Using saveFileDialog As New SaveFileDialog()
            saveFileDialog.Title = "Export OMR SVG Quality Test"
            saveFileDialog.Filter = "PDF files (*.pdf)|*.pdf"
            saveFileDialog.DefaultExt = "pdf"
            saveFileDialog.AddExtension = True
            saveFileDialog.FileName = "OMR_SVG_Quality_Test.pdf"

            If saveFileDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Saved so Finally can restore the user's preview zoom after printing at 1.0.
            Dim originalZoomFactor As Double = WebView2Preview.ZoomFactor

            Try
                ButtonExportPdf.Enabled = False
                LabelStatus.Text = "Exporting A4 PDF..."

                ' Force the SVG viewport to the physical A4 dimensions defined in the HTML page.
                WebView2Preview.ZoomFactor = 1.0R
                ' A short pause gives the WebView time to apply the new zoom before printing.
                Await Task.Delay(150)

                ' Passing Nothing for the settings uses the WebView2 default print settings.
                Dim printSucceeded As Boolean = Await WebView2Preview.CoreWebView2.PrintToPdfAsync(saveFileDialog.FileName, Nothing)

                ' Success needs both the reported result and the file on disk. Anything else is
                ' raised as an IOException so it reaches the same Catch and message as other
                ' export errors.
                If printSucceeded AndAlso File.Exists(saveFileDialog.FileName) Then
                    LabelStatus.Text = $"PDF exported: {saveFileDialog.FileName}"
                    MessageBox.Show(Me, OMRMessageBoxText.F("M106", "The PDF was exported successfully:\n\n{0}", saveFileDialog.FileName), OMRMessageBoxText.T("M105", "OMR SVG Quality Test"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Throw New IOException("WebView2 did not create the requested PDF file.")
                End If
            Catch ex As Exception
                LabelStatus.Text = "PDF export failed."
                MessageBox.Show(Me, OMRMessageBoxText.F("M107", "The PDF export failed:\n\n{0}", ex.Message), OMRMessageBoxText.T("M105", "OMR SVG Quality Test"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                WebView2Preview.ZoomFactor = originalZoomFactor
                ' Re-enabled from the ready flag rather than unconditionally, restoring the state
                ' the button had before the click.
                ButtonExportPdf.Enabled = _isWebViewReady
            End Try
        End Using
    End Sub

#End Region

End Class
