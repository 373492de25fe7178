' Builds a vertical toolbox of seven circular tool buttons stacked in a non-wrapping top-down flow
' panel inside a padded root panel. The constructor order matters. BuildLayout adds the buttons
' and runs the first layout, RegisterToolButtons fills ToolButtons and wires Click, and only then
' can SelectToolButton style them, since it iterates that list. _selectedToolButton holds the
' single active tool. A click toggles that tool and raises ToolSelected, while SelectToolByType
' and ClearToolSelection change the selection silently. Each resize of the flow panel recomputes
' button size and spacing so every button fits the available height.
Imports System.Drawing.Drawing2D

Public Class UC_OMRLeftToolbox
    Inherits UserControl

    Private Const PreferredToolButtonDiameter As Integer = 46
    Private Const MinimumToolButtonDiameter As Integer = 38
    Private Const PreferredToolButtonVerticalGap As Integer = 4
    Private Const MinimumToolButtonVerticalGap As Integer = 2
    Private Const ToolboxSidePadding As Integer = 5
    Private Const ToolboxTopPadding As Integer = 5

    ''' <summary>
    ''' Gray background of the control and root panel, which the buttons also take for the area
    ''' outside their circles.
    ''' </summary>
    Private Shared ReadOnly DesignerDarkGreenColor As Color = Color.FromArgb(128, 128, 128)
    Private Shared ReadOnly DesignerBeigeColor As Color = Color.Beige
    ''' <summary>
    ''' Circle fill used for the active tool; unselected buttons get the beige colour.
    ''' </summary>
    Private Shared ReadOnly DesignerSelectedColor As Color = Color.FromArgb(255, 235, 245)
    Private Shared ReadOnly DesignerBorderColor As Color = Color.FromArgb(95, 95, 80)
    Private Shared ReadOnly DesignerSelectedBorderColor As Color = Color.DeepSkyBlue

    Private ReadOnly PanelRoot As Panel = New Panel()
    Private ReadOnly FlowLayoutPanelTools As FlowLayoutPanel = New FlowLayoutPanel()

    Private ReadOnly ButtonSelectText As OMRToolboxButton = CreateToolButton("T", "Text", OMRToolboxToolType.Text)
    Private ReadOnly ButtonSelectLine As OMRToolboxButton = CreateToolButton("─", "Line", OMRToolboxToolType.Line)
    Private ReadOnly ButtonSelectShape As OMRToolboxButton = CreateToolButton("□", "Shape", OMRToolboxToolType.Shape)
    Private ReadOnly ButtonSelectBubbleGroup As OMRToolboxButton = CreateToolButton("●", "Bubbles", OMRToolboxToolType.BubbleGroup)
    Private ReadOnly ButtonSelectRegistrationMark As OMRToolboxButton = CreateToolButton("+", "Mark", OMRToolboxToolType.RegistrationMark)
    Private ReadOnly ButtonSelectQRCode As OMRToolboxButton = CreateToolButton("QR", "QR", OMRToolboxToolType.QRCode)
    Private ReadOnly ButtonSelectImage As OMRToolboxButton = CreateToolButton("▧", "Image", OMRToolboxToolType.Image)

    ''' <summary>
    ''' SelectToolButton and SelectToolByType consult this list, not the flow panel's controls.
    ''' </summary>
    Private ReadOnly ToolButtons As List(Of Button) = New List(Of Button)()
    ''' <summary>
    ''' Nothing means no tool is active.
    ''' </summary>
    Private _selectedToolButton As Button = Nothing
    ''' <summary>
    ''' Blocks re-entry if a Resize event fires while sizes and margins are being applied.
    ''' </summary>
    Private IsUpdatingResponsiveToolLayout As Boolean = False

    ''' <summary>
    ''' Raised only from button clicks, after the selection has already changed, so handlers calling
    ''' IsToolActive see the new state.
    ''' </summary>
    Public Event ToolSelected(sender As Object, e As OMRToolboxToolSelectedEventArgs)

    ' Initializes a new instance of the toolbox user control and builds its visual structure.
    Public Sub New()
        ' Initialization.
        Me.InitializeControl()

        ' Build.
        Me.BuildLayout()

        ' Register.
        Me.RegisterToolButtons()

        ' Set default selection.
        Me.SelectToolButton(Me.ButtonSelectText)
        ' Runs after the default selection; it replaces only the caption text and leaves the
        ' selection styling in place.
        Me.ApplyLocalizedLanguage()
    End Sub

    ' Applies the current language to all toolbox captions without recreating the controls.
    Public Sub ApplyLocalizedLanguage()
        ' Allows language refreshes to reach a control that has already been disposed without
        ' touching its buttons.
        If Me.IsDisposed Then Return

        ApplyLocalizedToolButton(Me.ButtonSelectText, "ToolTips.ButtonSelectText", "Text")
        ApplyLocalizedToolButton(Me.ButtonSelectLine, "ToolTips.ButtonSelectLine", "Line")
        ApplyLocalizedToolButton(Me.ButtonSelectShape, "ToolTips.ButtonSelectShape", "Shape")
        ApplyLocalizedToolButton(Me.ButtonSelectBubbleGroup, "ToolTips.ButtonSelectBubbleGroup", "Bubbles")
        ApplyLocalizedToolButton(Me.ButtonSelectRegistrationMark, "ToolTips.ButtonSelectRegistrationMark", "Mark")
        ApplyLocalizedToolButton(Me.ButtonSelectQRCode, "ToolTips.ButtonSelectQRCode", "QR")
        ApplyLocalizedToolButton(Me.ButtonSelectImage, "ToolTips.ButtonSelectImage", "Image")
        Me.Invalidate()
    End Sub

    Private Shared Sub ApplyLocalizedToolButton(ByVal button As OMRToolboxButton, ByVal languageKey As String, ByVal fallbackText As String)
        ' The same string becomes caption, Text and AccessibleName, so the painted label and the
        ' accessible name stay in step.
        Dim localizedText As String = OMRLanguageBridge.T(languageKey, fallbackText)
        button.ToolCaption = localizedText
        button.Text = localizedText
        button.AccessibleName = localizedText
        button.Invalidate()
    End Sub

    ' Initializes the base settings, properties and layout styles.
    Private Sub InitializeControl()
        ' Initialize.
        Me.Name = "UC_OMRLeftToolbox"
        Me.Dock = DockStyle.Fill
        Me.Margin = New Padding(0)
        Me.Padding = New Padding(0)
        Me.BackColor = DesignerDarkGreenColor
        Me.DoubleBuffered = True
    End Sub

    ' Builds the internal layout and adds all toolbox buttons to the panel.
    Private Sub BuildLayout()
        ' Initialize root panel.
        Me.PanelRoot.Name = "PanelRoot"
        Me.PanelRoot.Dock = DockStyle.Fill
        Me.PanelRoot.BackColor = DesignerDarkGreenColor
        ' Five pixels on each side, so the flow panel gets 10 px less width and height than the
        ' root panel.
        Me.PanelRoot.Padding = New Padding(5, 5, 5, 5)

        ' Initialize flow layout panel.
        Me.FlowLayoutPanelTools.Name = "FlowLayoutPanelTools"
        Me.FlowLayoutPanelTools.Dock = DockStyle.Fill
        ' Transparent here lets the buttons resolve their surrounding colour from the root panel.
        Me.FlowLayoutPanelTools.BackColor = Color.Transparent
        Me.FlowLayoutPanelTools.FlowDirection = FlowDirection.TopDown
        ' A single non-wrapping, non-scrolling column hides any button that does not fit, which is
        ' why the responsive layout shrinks buttons instead.
        Me.FlowLayoutPanelTools.WrapContents = False
        Me.FlowLayoutPanelTools.AutoScroll = False
        Me.FlowLayoutPanelTools.Padding = New Padding(0)
        Me.FlowLayoutPanelTools.Margin = New Padding(0)

        ' Add buttons to flow layout panel.
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectText)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectLine)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectShape)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectBubbleGroup)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectRegistrationMark)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectQRCode)
        Me.FlowLayoutPanelTools.Controls.Add(Me.ButtonSelectImage)

        ' Keep the toolbox responsive to the available control height.
        AddHandler Me.FlowLayoutPanelTools.Resize, AddressOf FlowLayoutPanelTools_Resize

        ' Add panel to this user control.
        Me.PanelRoot.Controls.Add(Me.FlowLayoutPanelTools)
        Me.Controls.Add(Me.PanelRoot)
        ' At construction the panel usually has no size yet. Width and height clamp to 1, the
        ' height per button becomes 1 \ 7 = 0, and the diameter is forced to 1 until a real resize
        ' arrives.
        Me.UpdateResponsiveToolButtonLayout()
    End Sub

    ' Registers all created buttons in an internal list.
    Private Sub RegisterToolButtons()
        ' Initialize list.
        Me.ToolButtons.Clear()

        ' Add buttons to list.
        Me.ToolButtons.Add(Me.ButtonSelectText)
        Me.ToolButtons.Add(Me.ButtonSelectLine)
        Me.ToolButtons.Add(Me.ButtonSelectShape)
        Me.ToolButtons.Add(Me.ButtonSelectBubbleGroup)
        Me.ToolButtons.Add(Me.ButtonSelectRegistrationMark)
        Me.ToolButtons.Add(Me.ButtonSelectQRCode)
        Me.ToolButtons.Add(Me.ButtonSelectImage)

        ' Proof each button.
        For Each ToolButton As Button In Me.ToolButtons
            ' Assign click event.
            AddHandler ToolButton.Click, AddressOf Me.ToolboxButton_Click
        Next

        ' Finished.
        Return
    End Sub

    ' Handles a click on any toolbox button.
    Private Sub ToolboxButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Initialize.
        Dim ClickedButton As Button = TryCast(sender, Button)
        Dim ToolType As OMRToolboxToolType

        ' Check if button is available.
        If ClickedButton Is Nothing Then Return

        ' A button whose Tag is not a tool type is ignored and raises no event.
        If TypeOf ClickedButton.Tag Is OMRToolboxToolType Then
            ToolType = DirectCast(ClickedButton.Tag, OMRToolboxToolType)

            ' Clicking the already active tool turns it off instead of reselecting it.
            If Me.IsToolActive(ToolType) Then
                ' Toggle behavior: selected tool is deactivated.
                Me.ClearToolSelection()
                RaiseEvent ToolSelected(Me, New OMRToolboxToolSelectedEventArgs(ToolType, False))
            Else
                ' Select tool.
                Me.SelectToolButton(ClickedButton)

                ' Raise event.
                RaiseEvent ToolSelected(Me, New OMRToolboxToolSelectedEventArgs(ToolType, True))
            End If
        End If

        ' Finished.
        Return
    End Sub

    ' Responds to changes in toolbox panel size and refreshes the button layout.
    Private Sub FlowLayoutPanelTools_Resize(ByVal sender As Object, ByVal e As EventArgs)
        ' Update responsive toolbar buttons.
        Me.UpdateResponsiveToolButtonLayout()

        ' Finished.
        Return
    End Sub

    ' Updates button size and vertical spacing so all tools remain fully visible.
    Private Sub UpdateResponsiveToolButtonLayout()
        ' Initialize.
        Dim ButtonCount As Integer
        Dim AvailableWidth As Integer
        Dim AvailableHeight As Integer
        Dim MaxButtonWidth As Integer
        Dim MaxButtonHeightForAllButtons As Integer
        Dim ButtonDiameter As Integer
        Dim NeutralVerticalGap As Integer
        Dim AvailableExtraHeight As Integer
        Dim VerticalGap As Integer
        Dim ToolButtonLeftMargin As Integer

        If Me.FlowLayoutPanelTools Is Nothing OrElse Me.IsUpdatingResponsiveToolLayout Then Return

        ' Initialize.
        ButtonCount = Me.FlowLayoutPanelTools.Controls.Count

        If ButtonCount <= 0 Then Return

        Me.IsUpdatingResponsiveToolLayout = True

        Try
            ' Initialize.
            AvailableWidth = Math.Max(1, Me.FlowLayoutPanelTools.ClientSize.Width)
            AvailableHeight = Math.Max(1, Me.FlowLayoutPanelTools.ClientSize.Height)

            ' Initialize.
            MaxButtonWidth = Math.Max(1, AvailableWidth - 2)
            ' Two pixels (the minimum gap) are reserved between each pair of buttons before
            ' dividing. For a panel 56x300 with 7 buttons, this gives (300-12) \ 7 = 41.
            MaxButtonHeightForAllButtons = Math.Max(1, AvailableHeight - (2 * Math.Max(0, ButtonCount - 1))) \ ButtonCount

            ' Initialize.
            ButtonDiameter = Math.Min(UC_OMRLeftToolbox.PreferredToolButtonDiameter, Math.Min(MaxButtonWidth, MaxButtonHeightForAllButtons))

            ' The 38 px floor applies only when both width and height allow it. For a 200 px tall
            ' panel, (200-12) \ 7 = 26, so the buttons shrink to 26 and still all fit.
            If MaxButtonWidth >= UC_OMRLeftToolbox.MinimumToolButtonDiameter AndAlso MaxButtonHeightForAllButtons >= UC_OMRLeftToolbox.MinimumToolButtonDiameter Then
                ButtonDiameter = Math.Max(UC_OMRLeftToolbox.MinimumToolButtonDiameter, ButtonDiameter)
            End If

            ButtonDiameter = Math.Max(1, ButtonDiameter)

            ' Initialize.
            NeutralVerticalGap = 0

            ' Initialize.
            AvailableExtraHeight = Math.Max(0, AvailableHeight - (ButtonDiameter * ButtonCount))

            VerticalGap = NeutralVerticalGap

            If ButtonCount > 1 Then
                ' The extra height is spread over the six gaps: 13 \ 6 = 2, capped at the
                ' preferred 4.
                VerticalGap = AvailableExtraHeight \ (ButtonCount - 1)
                VerticalGap = Math.Min(UC_OMRLeftToolbox.PreferredToolButtonVerticalGap, VerticalGap)

                ' The 2 px minimum is enforced only if the extra height covers it for every gap,
                ' here 13 ≥ 12.
                If AvailableExtraHeight >= UC_OMRLeftToolbox.MinimumToolButtonVerticalGap * (ButtonCount - 1) Then
                    VerticalGap = Math.Max(UC_OMRLeftToolbox.MinimumToolButtonVerticalGap, VerticalGap)
                End If
            End If

            ' Calculate horizontal left margin once so the buttons are centered horizontally.
            ToolButtonLeftMargin = Math.Max(0, (AvailableWidth - ButtonDiameter) \ 2)

            ' Initialize.
            Dim ButtonIndex As Integer = 0

            ' Proof each control.
            For Each Control As Control In Me.FlowLayoutPanelTools.Controls
                ' Change size.
                Control.Size = New Size(ButtonDiameter, ButtonDiameter)

                ' Change margin.
                Dim bottomMargin As Integer = If(ButtonIndex < ButtonCount - 1, VerticalGap, 0)
                ' Overwrites the margin and size given in CreateToolButton.
                Control.Margin = New Padding(ToolButtonLeftMargin, 0, 0, bottomMargin)

                ' Invalidate.
                Control.Invalidate()

                ' Increase ButtonIndex.
                ButtonIndex += 1
            Next

            ' The toolbar is constrained to the visible control area.
            Me.FlowLayoutPanelTools.AutoScroll = False
        Finally
            ' Resetting in Finally keeps an exception from leaving layout updates blocked for
            ' good.
            Me.IsUpdatingResponsiveToolLayout = False
        End Try
    End Sub

    ' Checks whether the specified tool is currently active.
    Public Function IsToolActive(ByVal toolType As OMRToolboxToolType) As Boolean
        ' Exit if nothing selected.
        If Me._selectedToolButton Is Nothing Then Return False

        ' Compares against the Tag of the selected button; with no selection, or a non-tool Tag,
        ' the result is False.
        Return TypeOf Me._selectedToolButton.Tag Is OMRToolboxToolType AndAlso DirectCast(Me._selectedToolButton.Tag, OMRToolboxToolType) = toolType
    End Function

    ' Selects the button associated with the specified tool type.
    Public Sub SelectToolByType(ByVal toolType As OMRToolboxToolType)
        ' Proof each button.
        For Each ToolButton As Button In Me.ToolButtons
            ' Check if tag matches.
            If TypeOf ToolButton.Tag Is OMRToolboxToolType AndAlso DirectCast(ToolButton.Tag, OMRToolboxToolType) = toolType Then
                ' The first button whose Tag matches is selected; no ToolSelected event is raised.
                Me.SelectToolButton(ToolButton)
                Return
            End If
        Next

        ' Clear selection.
        Me.SelectToolButton(Nothing)

        ' Finished.
        Return
    End Sub

    ' Clears the currently active tool selection.
    Public Sub ClearToolSelection()
        ' Clear.
        Me.SelectToolButton(Nothing)

        ' Finished.
        Return
    End Sub

    ' Selects the specified toolbox button and updates its visual state.
    Private Sub SelectToolButton(ByVal selectedButton As Button)
        ' Initialize selected button.
        Me._selectedToolButton = selectedButton

        ' Proof each button.
        For Each ToolButton As Button In Me.ToolButtons
            ' Initialize.
            Dim CircularToolButton As OMRToolboxButton = TryCast(ToolButton, OMRToolboxButton)

            ' Check selection state.
            If ToolButton Is selectedButton Then
                ' Assign selected style.
                ToolButton.BackColor = DesignerSelectedColor
                ' For a selected button the painted border colour comes from IsSelectedTool,
                ' whatever FlatAppearance holds.
                ToolButton.FlatAppearance.BorderColor = DesignerSelectedBorderColor
                ToolButton.FlatAppearance.BorderSize = 2

                ' Assign selected state to circular button.
                If CircularToolButton IsNot Nothing Then
                    CircularToolButton.IsSelectedTool = True
                End If
            Else
                ' Assign unselected style.
                ToolButton.BackColor = DesignerBeigeColor
                ' This colour is the one the circle border actually shows for unselected buttons.
                ToolButton.FlatAppearance.BorderColor = DesignerBorderColor
                ToolButton.FlatAppearance.BorderSize = 1

                ' Assign unselected state to circular button.
                If CircularToolButton IsNot Nothing Then
                    CircularToolButton.IsSelectedTool = False
                End If
            End If

            ' Invalidate.
            ToolButton.Invalidate()
        Next

        ' Finished.
        Return
    End Sub

    ' Creates a configured toolbox button.
    Private Shared Function CreateToolButton(ByVal symbolText As String, ByVal captionText As String, ByVal toolType As OMRToolboxToolType) As OMRToolboxButton
        ' Initialize.
        CreateToolButton = New OMRToolboxButton() With {
            .Name = "ButtonSelect" & toolType.ToString(),
            .ToolSymbol = symbolText,
            .ToolCaption = captionText,
            .Text = captionText,
            .AccessibleName = captionText,
            .Tag = toolType,
            .Width = UC_OMRLeftToolbox.PreferredToolButtonDiameter,
            .Height = UC_OMRLeftToolbox.PreferredToolButtonDiameter,
            .Margin = New Padding(0, 0, 0, 4),
            .Padding = New Padding(0),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = UC_OMRLeftToolbox.DesignerBeigeColor,
            .ForeColor = Color.Black,
            .Font = New Font("Segoe UI", 7.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Cursor = Cursors.Hand,
            .TabStop = False,
            .UseVisualStyleBackColor = False
        }

        ' Assign colors.
        CreateToolButton.FlatAppearance.BorderColor = UC_OMRLeftToolbox.DesignerBorderColor
        CreateToolButton.FlatAppearance.BorderSize = 1
        CreateToolButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(250, 250, 225)
        CreateToolButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(235, 235, 205)

        ' Finished.
        Return CreateToolButton
    End Function

End Class
