' Holds the answer-visibility and watermark options for a question paper, and provides a modal
' dialog to edit them. The settings class is a plain value holder with defaults and a
' field-by-field copy. The dialog copies the settings it receives, or fresh defaults when it
' receives Nothing. It loads them into check boxes, a text box, a placement list and two numeric
' spinners, and ResultSettings builds a new settings object from whatever those controls hold when
' it is read. OK closes the dialog only when the watermark is off or has non-blank text, and the
' watermark inputs stay enabled only while the watermark check box is ticked.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Value object for answer and watermark options; the constructor supplies the defaults used
''' whenever no settings are passed to the dialog.
''' </summary>
Friend NotInheritable Class QuestionPaperAnswerWatermarkSettings

    Public Sub New()
        ShowAnswersInDesign = True
        ShowAnswersWhenPrinting = False
        ShowWatermark = False
        WatermarkText = "Answer Key"
        WatermarkPlacement = QuestionPaperWatermarkPlacement.Center
        ' The defaults of 42 pt and 18 percent lie inside the dialog's spinner ranges of 12-120
        ' and 5-100, so they load without clamping.
        WatermarkFontSizePt = 42D
        WatermarkOpacityPercent = 18
    End Sub

    Public Property ShowAnswersInDesign As Boolean

    Public Property ShowAnswersWhenPrinting As Boolean

    Public Property ShowWatermark As Boolean

    Public Property WatermarkText As String

    Public Property WatermarkPlacement As QuestionPaperWatermarkPlacement

    Public Property WatermarkFontSizePt As Decimal

    Public Property WatermarkOpacityPercent As Integer

    ''' <summary>
    ''' Copies all seven properties into a new instance; every property is a value type or an
    ''' immutable string, so the copy and the source can change independently.
    ''' </summary>
    Public Function CloneSettings() As QuestionPaperAnswerWatermarkSettings
        Return New QuestionPaperAnswerWatermarkSettings() With {
            .ShowAnswersInDesign = ShowAnswersInDesign,
            .ShowAnswersWhenPrinting = ShowAnswersWhenPrinting,
            .ShowWatermark = ShowWatermark,
            .WatermarkText = WatermarkText,
            .WatermarkPlacement = WatermarkPlacement,
            .WatermarkFontSizePt = WatermarkFontSizePt,
            .WatermarkOpacityPercent = WatermarkOpacityPercent
        }
    End Function

End Class

Friend NotInheritable Class FormQuestionPaperAnswerWatermarkSettings
    Inherits Form

    Private ReadOnly CheckShowAnswersInDesign As CheckBox
    Private ReadOnly CheckShowAnswersWhenPrinting As CheckBox
    Private ReadOnly CheckShowWatermark As CheckBox
    Private ReadOnly TextWatermark As TextBox
    Private ReadOnly ComboPlacement As ComboBox
    Private ReadOnly NumericFontSize As NumericUpDown
    Private ReadOnly NumericOpacity As NumericUpDown
    Private ReadOnly ButtonOk As Button
    Private ReadOnly ButtonCancel As Button

    ''' <summary>
    ''' Private copy taken in the constructor and read only while the controls are filled, so later
    ''' changes to the caller's object do not alter what the dialog loaded.
    ''' </summary>
    Private ReadOnly InitialSettings As QuestionPaperAnswerWatermarkSettings

    Public Sub New(settings As QuestionPaperAnswerWatermarkSettings)
        MyBase.New()

        ' If() substitutes default settings when the caller passes Nothing, so the code below can
        ' read InitialSettings without null checks.
        InitialSettings = If(settings, New QuestionPaperAnswerWatermarkSettings()).CloneSettings()

        Text = UiText("Text", "Answers and Watermark Settings")
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(570, 465)
        Font = New Font("Segoe UI", 10.0F)
        Dim currentLanguageCode As String = OMRLanguageBridge.CurrentLanguageCode
        ' Right-to-left layout is chosen only for the codes AR, FA and UR, compared without case,
        ' so "ar" also matches; RightToLeftLayout then mirrors the whole form.
        Dim useRightToLeftLayout As Boolean = String.Equals(currentLanguageCode, "AR", StringComparison.OrdinalIgnoreCase) OrElse
                                                String.Equals(currentLanguageCode, "FA", StringComparison.OrdinalIgnoreCase) OrElse
                                                String.Equals(currentLanguageCode, "UR", StringComparison.OrdinalIgnoreCase)
        RightToLeft = If(useRightToLeftLayout, RightToLeft.Yes, RightToLeft.No)
        RightToLeftLayout = useRightToLeftLayout

        ' Content goes into row 1, which takes the remaining height, and the buttons go into row
        ' 2, which is fixed at 52 pixels.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(16),
            .BackColor = Color.White
        }
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))

        Dim answersGroup As New GroupBox() With {
            .Text = UiText("AnswersGroup", "Answers"),
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .Padding = New Padding(14, 12, 14, 14),
            .Margin = New Padding(0, 0, 0, 12)
        }

        Dim answersLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 2
        }

        CheckShowAnswersInDesign = New CheckBox() With {
            .Text = UiText("ShowInDesign", "Show answers while designing"),
            .AutoSize = True,
            .Checked = InitialSettings.ShowAnswersInDesign,
            .Margin = New Padding(4, 7, 4, 7)
        }
        CheckShowAnswersWhenPrinting = New CheckBox() With {
            .Text = UiText("ShowWhenPrinting", "Show answers in preview and printing"),
            .AutoSize = True,
            .Checked = InitialSettings.ShowAnswersWhenPrinting,
            .Margin = New Padding(4, 7, 4, 7)
        }
        answersLayout.Controls.Add(CheckShowAnswersInDesign, 0, 0)
        answersLayout.Controls.Add(CheckShowAnswersWhenPrinting, 0, 1)
        answersGroup.Controls.Add(answersLayout)

        Dim watermarkGroup As New GroupBox() With {
            .Text = UiText("WatermarkGroup", "Watermark"),
            .Dock = DockStyle.Fill,
            .Padding = New Padding(14, 12, 14, 14),
            .Margin = New Padding(0)
        }

        Dim watermarkLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 5
        }
        watermarkLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        watermarkLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Adds five fixed 45-pixel rows, one each for the check box, text, placement, font size
        ' and opacity.
        For rowIndex As Integer = 0 To 4
            watermarkLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 45.0F))
        Next

        CheckShowWatermark = New CheckBox() With {
            .Text = UiText("ShowWatermark", "Show watermark"),
            .AutoSize = True,
            .Checked = InitialSettings.ShowWatermark,
            .Anchor = AnchorStyles.Right,
            .Margin = New Padding(4)
        }
        ' The check box spans both columns, so it has no label in column 0.
        watermarkLayout.SetColumnSpan(CheckShowWatermark, 2)
        watermarkLayout.Controls.Add(CheckShowWatermark, 0, 0)

        ' The text box takes its reading direction from the same language test as the form, so
        ' right-to-left watermark text is entered naturally.
        TextWatermark = New TextBox() With {
            .Text = InitialSettings.WatermarkText,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 7, 4, 7),
            .RightToLeft = If(useRightToLeftLayout, RightToLeft.Yes, RightToLeft.No)
        }
        watermarkLayout.Controls.Add(CreateFieldLabel(UiText("WatermarkText", "Text")), 0, 1)
        watermarkLayout.Controls.Add(TextWatermark, 1, 1)

        ComboPlacement = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 7, 4, 7)
        }
        ' The choices must be added before SelectPlacement runs, because the selection searches
        ' the items list; if the list were empty, nothing would be selected.
        AddPlacementChoices()
        SelectPlacement(InitialSettings.WatermarkPlacement)
        watermarkLayout.Controls.Add(CreateFieldLabel(UiText("Placement", "Position / direction")), 0, 2)
        watermarkLayout.Controls.Add(ComboPlacement, 1, 2)

        ' In the initializer, Minimum and Maximum are set before Value, and the stored size is
        ' clamped first, because NumericUpDown rejects a Value outside its range; a saved 200
        ' loads as 120 and a saved 8 as 12.
        NumericFontSize = New NumericUpDown() With {
            .Minimum = 12D,
            .Maximum = 120D,
            .DecimalPlaces = 0,
            .Increment = 1D,
            .Value = ClampDecimal(InitialSettings.WatermarkFontSizePt, 12D, 120D),
            .Dock = DockStyle.Left,
            .Width = 110,
            .Margin = New Padding(4, 7, 4, 7)
        }
        watermarkLayout.Controls.Add(CreateFieldLabel(UiText("FontSize", "Font size (pt)")), 0, 3)
        watermarkLayout.Controls.Add(NumericFontSize, 1, 3)

        ' The same clamping applies to opacity, so a stored 3 percent loads as 5 and 150 loads as
        ' 100.
        NumericOpacity = New NumericUpDown() With {
            .Minimum = 5D,
            .Maximum = 100D,
            .DecimalPlaces = 0,
            .Increment = 1D,
            .Value = ClampDecimal(InitialSettings.WatermarkOpacityPercent, 5D, 100D),
            .Dock = DockStyle.Left,
            .Width = 110,
            .Margin = New Padding(4, 7, 4, 7)
        }
        watermarkLayout.Controls.Add(CreateFieldLabel(UiText("Opacity", "Opacity (%)")), 0, 4)
        watermarkLayout.Controls.Add(NumericOpacity, 1, 4)
        watermarkGroup.Controls.Add(watermarkLayout)

        Dim contentLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0)
        }
        contentLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        contentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        contentLayout.Controls.Add(answersGroup, 0, 0)
        contentLayout.Controls.Add(watermarkGroup, 0, 1)

        ' RightToLeft is forced to No so OK stays left of Cancel even when the form uses
        ' right-to-left layout.
        Dim buttonPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 9, 0, 0),
            .RightToLeft = RightToLeft.No
        }

        ' OK has no DialogResult of its own; ButtonOk_Click decides whether the dialog closes,
        ' which lets validation block it.
        ButtonOk = New Button() With {
            .Text = UiText("OK", "OK"),
            .Width = 125,
            .Height = 34
        }
        ' Cancel closes the modal dialog directly through its DialogResult, with no validation.
        ButtonCancel = New Button() With {
            .Text = UiText("Cancel", "Cancel"),
            .Width = 125,
            .Height = 34,
            .DialogResult = DialogResult.Cancel
        }
        buttonPanel.Controls.Add(ButtonOk)
        buttonPanel.Controls.Add(ButtonCancel)

        root.Controls.Add(contentLayout, 0, 1)
        root.Controls.Add(buttonPanel, 0, 2)
        Controls.Add(root)
        ' Enter triggers OK, so it goes through the same validation, and Escape maps to Cancel.
        AcceptButton = ButtonOk
        CancelButton = ButtonCancel

        AddHandler CheckShowWatermark.CheckedChanged, AddressOf CheckShowWatermark_CheckedChanged
        AddHandler ButtonOk.Click, AddressOf ButtonOk_Click
        ' The handler is attached after Checked was already set in the initializer, so this call
        ' applies the initial enabled state; without it, the inputs would start enabled even with
        ' the watermark off.
        UpdateWatermarkControlsEnabledState()
    End Sub

    ''' <summary>
    ''' Builds a fresh object from the controls on each read. Text is trimmed, placement falls back
    ''' to Center if nothing is selected, and the spinner decimal becomes an Integer. The spinner
    ''' shows no decimal places, so the value is normally already whole.
    ''' </summary>
    Public ReadOnly Property ResultSettings As QuestionPaperAnswerWatermarkSettings
        Get
            Dim placement As QuestionPaperWatermarkPlacement = QuestionPaperWatermarkPlacement.Center
            Dim choice As PlacementChoice = TryCast(ComboPlacement.SelectedItem, PlacementChoice)
            If choice IsNot Nothing Then placement = choice.Placement

            Return New QuestionPaperAnswerWatermarkSettings() With {
                .ShowAnswersInDesign = CheckShowAnswersInDesign.Checked,
                .ShowAnswersWhenPrinting = CheckShowAnswersWhenPrinting.Checked,
                .ShowWatermark = CheckShowWatermark.Checked,
                .WatermarkText = TextWatermark.Text.Trim(),
                .WatermarkPlacement = placement,
                .WatermarkFontSizePt = NumericFontSize.Value,
                .WatermarkOpacityPercent = Convert.ToInt32(NumericOpacity.Value)
            }
        End Get
    End Property

    ''' <summary>
    ''' Pairs a localized caption with its placement value; the combo box displays an item by
    ''' calling ToString, which returns the caption.
    ''' </summary>
    Private NotInheritable Class PlacementChoice

        Public Sub New(caption As String, placement As QuestionPaperWatermarkPlacement)
            Me.Caption = caption
            Me.Placement = placement
        End Sub

        Public ReadOnly Property Caption As String

        Public ReadOnly Property Placement As QuestionPaperWatermarkPlacement

        Public Overrides Function ToString() As String
            Return Caption
        End Function

    End Class

    ''' <summary>
    ''' Builds a right-aligned, vertically centred label that fills its cell in column 0 of the
    ''' watermark grid.
    ''' </summary>
    Private Shared Function CreateFieldLabel(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Margin = New Padding(4)
        }
    End Function

    ''' <summary>
    ''' Prefixes the key with the form's name, so "OK" is looked up as
    ''' "FormQuestionPaperAnswerWatermarkSettings.OK", with the English text passed as the fallback.
    ''' </summary>
    Private Shared Function UiText(key As String, englishFallback As String) As String
        Return OMRLanguageBridge.T("FormQuestionPaperAnswerWatermarkSettings." & key, englishFallback)
    End Function

    ''' <summary>
    ''' The order added here is the dropdown order, and it makes Center index 0, which
    ''' SelectPlacement uses as its fallback.
    ''' </summary>
    Private Sub AddPlacementChoices()
        ComboPlacement.Items.Add(New PlacementChoice(UiText("Center", "Center of page"), QuestionPaperWatermarkPlacement.Center))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("TopCenter", "Top center"), QuestionPaperWatermarkPlacement.TopCenter))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("BottomCenter", "Bottom center"), QuestionPaperWatermarkPlacement.BottomCenter))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("MiddleRight", "Middle right"), QuestionPaperWatermarkPlacement.MiddleRight))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("MiddleLeft", "Middle left"), QuestionPaperWatermarkPlacement.MiddleLeft))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("TopRight", "Top right corner"), QuestionPaperWatermarkPlacement.TopRight))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("TopLeft", "Top left corner"), QuestionPaperWatermarkPlacement.TopLeft))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("BottomRight", "Bottom right corner"), QuestionPaperWatermarkPlacement.BottomRight))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("BottomLeft", "Bottom left corner"), QuestionPaperWatermarkPlacement.BottomLeft))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("DiagonalDown", "Diagonal \"), QuestionPaperWatermarkPlacement.DiagonalDown))
        ComboPlacement.Items.Add(New PlacementChoice(UiText("DiagonalUp", "Diagonal /"), QuestionPaperWatermarkPlacement.DiagonalUp))
    End Sub

    ''' <summary>
    ''' Selects the first item whose Placement matches. If no item matches the stored value, index 0
    ''' (Center of page) is selected instead, so the combo box is never left blank while it has
    ''' items.
    ''' </summary>
    Private Sub SelectPlacement(placement As QuestionPaperWatermarkPlacement)
        For index As Integer = 0 To ComboPlacement.Items.Count - 1
            Dim choice As PlacementChoice = TryCast(ComboPlacement.Items(index), PlacementChoice)
            If choice IsNot Nothing AndAlso choice.Placement = placement Then
                ComboPlacement.SelectedIndex = index
                Return
            End If
        Next
        If ComboPlacement.Items.Count > 0 Then ComboPlacement.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Caps the value at maximum, then raises it to at least minimum: for 150 within 12-120,
    ''' Min(120, 150) = 120 and Max(12, 120) = 120; for 5, Min gives 5 and Max gives 12.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Decimal, minimum As Decimal, maximum As Decimal) As Decimal
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    ''' <summary>
    ''' Widens the Integer opacity to Decimal, so it can share the same clamp and be assigned to
    ''' NumericUpDown.Value.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Integer, minimum As Decimal, maximum As Decimal) As Decimal
        Return ClampDecimal(CDec(value), minimum, maximum)
    End Function

    Private Sub CheckShowWatermark_CheckedChanged(sender As Object, e As EventArgs)
        UpdateWatermarkControlsEnabledState()
    End Sub

    ''' <summary>
    ''' Only the four watermark inputs follow the check box; the two answer check boxes stay enabled
    ''' either way.
    ''' </summary>
    Private Sub UpdateWatermarkControlsEnabledState()
        Dim enabled As Boolean = CheckShowWatermark.Checked
        TextWatermark.Enabled = enabled
        ComboPlacement.Enabled = enabled
        NumericFontSize.Enabled = enabled
        NumericOpacity.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Blocks closing only when the watermark is on and the text is empty or whitespace, so "   "
    ''' is refused while blank text with the watermark off is accepted. Setting DialogResult to OK
    ''' then closes the modal form.
    ''' </summary>
    Private Sub ButtonOk_Click(sender As Object, e As EventArgs)
        If CheckShowWatermark.Checked AndAlso String.IsNullOrWhiteSpace(TextWatermark.Text) Then
            MessageBox.Show(Me,
                            UiText("EmptyWatermark", "Enter watermark text or disable the watermark."),
                            UiText("WatermarkMessageTitle", "Watermark"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            TextWatermark.Focus()
        Else
            DialogResult = DialogResult.OK
        End If
    End Sub

End Class
