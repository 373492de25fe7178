' Manages the designer form's measurement features and its modifier-key hints. Ruler and crosshair
' guide options are read from and written to ProgramSettings, and guide and measurement-tool
' settings are pushed into UserControlomrPageDesigner1. A measurement tools popup is built on
' first use and shown next to _omrMeasurementToolsButton. When a measurement mode starts, the
' other editing modes are turned off; when another tool takes over, the measurement mode is
' stopped under a transition flag so the change is not undone. After the form is shown, a deferred
' step adds Ctrl/Alt/Shift hint badges with tooltips, starts a 240 ms timer and enlarges the
' bottom panel at most once.
Imports System.IO

Partial Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    Private OMRHintsTimer As Timer
    Private OMRHintsToolTip As ToolTip
    Private OMRHintsCtrlPicture As PictureBox
    Private OMRHintsAltPicture As PictureBox
    Private OMRHintsShiftPicture As PictureBox
    ''' <summary>
    ''' All four start as Nothing, which these declarations allow, so a first value can be told
    ''' apart from a recorded False.
    ''' </summary>
    Private OMRHintsLastCtrl As Boolean?
    Private OMRHintsLastAlt As Boolean?
    Private OMRHintsLastShift As Boolean?
    Private OMRHintsLastQuestionPaper As Boolean?
    Private ReadOnly OMRHintsOriginalIcons As New Dictionary(Of PictureBox, Image)()
    Private ReadOnly OMRHintsRenderedImages As New Dictionary(Of PictureBox, Image)()
    Private OMRHintsQuestionDragStartedInBank As Boolean
    Private OMRHintsQuestionPaperTextToolbox As Control
    ''' <summary>
    ''' Set once the bottom panel has been enlarged, or once the persisted flag shows an earlier
    ''' session did it; OMRHints_ExpandBottomPanelOnce returns early while it is True.
    ''' </summary>
    Private OMRHintsBottomHeightAdjusted As Boolean
    ''' <summary>
    ''' Restore and save use the same section and keys: three booleans for guide visibility and two
    ''' colors stored as ARGB integers.
    ''' </summary>
    Private Const MeasurementGuidesIniSection As String = "MeasurementGuides"
    Private Const MeasurementGuidesIniHorizontalRulerKey As String = "HorizontalRuler"
    Private Const MeasurementGuidesIniVerticalRulerKey As String = "VerticalRuler"
    Private Const MeasurementGuidesIniMouseCrosshairKey As String = "MouseCrosshair"
    Private Const MeasurementGuidesIniXAxisColorKey As String = "XAxisColor"
    Private Const MeasurementGuidesIniYAxisColorKey As String = "YAxisColor"
    Private Const MeasurementGuidesPanelMinimumHeight As Integer = 193
    ''' <summary>
    ''' Makes the restore one-shot for the form's lifetime, even when ProgramSettings is Nothing or
    ''' reading fails.
    ''' </summary>
    Private MeasurementGuidesSettingsRestored As Boolean
    ''' <summary>
    ''' The guides control is only read here and is never created in this file; every use first
    ''' checks it for Nothing and IsDisposed.
    ''' </summary>
    Private RuntimeMeasurementGuidesControl As OMRMeasurementGuidesControl
    ''' <summary>
    ''' The control, host and dropdown are created together in EnsureRuntimeMeasurementToolsPopup
    ''' and set back to Nothing together in the FormClosing handler.
    ''' </summary>
    Private RuntimeMeasurementToolsControl As OMRMeasurementToolsControl
    Private RuntimeMeasurementToolsHost As ToolStripControlHost
    Private RuntimeMeasurementToolsDropDown As ToolStripDropDown
    ''' <summary>
    ''' True once competing modes have been turned off for the current measurement mode, so that
    ''' step runs only on a change between None and an active mode, not on every settings change.
    ''' </summary>
    Private _omrMeasurementInteractionActive As Boolean
    ''' <summary>
    ''' True only while DeactivateInteractiveMode runs on behalf of another tool; the
    ''' SettingsChanged handler then skips restoring the cursor mode.
    ''' </summary>
    Private _omrMeasurementExternalToolTransition As Boolean

    ''' <summary>
    ''' Loads the stored guide options into the guides control. The control's current values are
    ''' passed as defaults, so a missing key leaves that option unchanged. Exceptions are swallowed.
    ''' </summary>
    Private Sub RestoreMeasurementGuidesSettings()

        If MeasurementGuidesSettingsRestored OrElse RuntimeMeasurementGuidesControl Is Nothing OrElse RuntimeMeasurementGuidesControl.IsDisposed Then
            Return
        End If

        ' The flag is set before the ProgramSettings check, so a call made while there is no
        ' settings object still uses up the single restore.
        MeasurementGuidesSettingsRestored = True

        If ProgramSettings Is Nothing Then
            Return
        End If

        Try
            ' Colors round-trip through ToArgb/FromArgb as signed integers; opaque red, for
            ' example, is stored as -65536 (0xFFFF0000).
            Dim defaultArgb As Integer = RuntimeMeasurementGuidesControl.XAxisColor.ToArgb()
            Dim defaultYArgb As Integer = RuntimeMeasurementGuidesControl.YAxisColor.ToArgb()
            RuntimeMeasurementGuidesControl.ApplyStoredSettings(ProgramSettings.GetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniHorizontalRulerKey, RuntimeMeasurementGuidesControl.ShowHorizontalRuler), ProgramSettings.GetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniVerticalRulerKey, RuntimeMeasurementGuidesControl.ShowVerticalRuler), ProgramSettings.GetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniMouseCrosshairKey, RuntimeMeasurementGuidesControl.ShowMouseCrosshair), System.Drawing.Color.FromArgb(ProgramSettings.GetInteger(MeasurementGuidesIniSection, MeasurementGuidesIniXAxisColorKey, defaultArgb)), System.Drawing.Color.FromArgb(ProgramSettings.GetInteger(MeasurementGuidesIniSection, MeasurementGuidesIniYAxisColorKey, defaultYArgb)))
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Writes all five guide values and then calls Save so they reach storage; any exception along
    ''' the way is swallowed.
    ''' </summary>
    Private Sub SaveMeasurementGuidesSettings()

        If ProgramSettings Is Nothing OrElse RuntimeMeasurementGuidesControl Is Nothing OrElse RuntimeMeasurementGuidesControl.IsDisposed Then
            Return
        End If

        Try
            ProgramSettings.SetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniHorizontalRulerKey, RuntimeMeasurementGuidesControl.ShowHorizontalRuler)
            ProgramSettings.SetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniVerticalRulerKey, RuntimeMeasurementGuidesControl.ShowVerticalRuler)
            ProgramSettings.SetBoolean(MeasurementGuidesIniSection, MeasurementGuidesIniMouseCrosshairKey, RuntimeMeasurementGuidesControl.ShowMouseCrosshair)
            ProgramSettings.SetInteger(MeasurementGuidesIniSection, MeasurementGuidesIniXAxisColorKey, RuntimeMeasurementGuidesControl.XAxisColor.ToArgb())
            ProgramSettings.SetInteger(MeasurementGuidesIniSection, MeasurementGuidesIniYAxisColorKey, RuntimeMeasurementGuidesControl.YAxisColor.ToArgb())
            ProgramSettings.Save()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Copies the guides control's current state to the page designer and does nothing if either
    ''' control is missing or disposed.
    ''' </summary>
    Private Sub ApplyMeasurementGuidesSettingsToPage()

        If RuntimeMeasurementGuidesControl Is Nothing OrElse RuntimeMeasurementGuidesControl.IsDisposed OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        UserControlomrPageDesigner1.ConfigureMeasurementGuides(RuntimeMeasurementGuidesControl.ShowHorizontalRuler, RuntimeMeasurementGuidesControl.ShowVerticalRuler, RuntimeMeasurementGuidesControl.ShowMouseCrosshair, RuntimeMeasurementGuidesControl.XAxisColor, RuntimeMeasurementGuidesControl.YAxisColor)

    End Sub

    ''' <summary>
    ''' Toggles the popup, building it first if it does not exist yet.
    ''' </summary>
    Private Sub OMRMeasurementToolsButton_Click(sender As Object, e As EventArgs)

        EnsureRuntimeMeasurementToolsPopup()

        If RuntimeMeasurementToolsDropDown Is Nothing OrElse RuntimeMeasurementToolsDropDown.IsDisposed Then
            Return
        End If

        If RuntimeMeasurementToolsDropDown.Visible Then
            RuntimeMeasurementToolsDropDown.Close(ToolStripDropDownCloseReason.CloseCalled)
        Else
            ShowRuntimeMeasurementToolsPopup()
        End If

    End Sub

    ''' <summary>
    ''' Does nothing while a live dropdown exists, so the popup and its handlers are created only
    ''' once. After the FormClosing handler clears the fields, a later call would build a fresh set.
    ''' </summary>
    Private Sub EnsureRuntimeMeasurementToolsPopup()

        If RuntimeMeasurementToolsDropDown IsNot Nothing AndAlso Not RuntimeMeasurementToolsDropDown.IsDisposed Then
            Return
        End If

        ' Builds the tool's detailed popup on first click:
        ' compact control, tool-strip host and dropdown.
        RuntimeMeasurementToolsControl = New OMRMeasurementToolsControl() With {
            .Name = "RuntimeMeasurementToolsControl"
        }

        AddHandler RuntimeMeasurementToolsControl.SettingsChanged, AddressOf RuntimeMeasurementToolsControl_SettingsChanged
        AddHandler RuntimeMeasurementToolsControl.ClearLastRequested, AddressOf RuntimeMeasurementToolsControl_ClearLastRequested
        AddHandler RuntimeMeasurementToolsControl.ClearAllRequested, AddressOf RuntimeMeasurementToolsControl_ClearAllRequested

        ' AutoSize is off and the host takes the control's size. The dropdown is 2 pixels larger
        ' on each axis to fit its 1-pixel padding border; a 200x150 control, for example, gives a
        ' 202x152 dropdown.
        RuntimeMeasurementToolsHost = New ToolStripControlHost(RuntimeMeasurementToolsControl) With {
            .AutoSize = False,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .Size = RuntimeMeasurementToolsControl.Size
        }

        RuntimeMeasurementToolsDropDown = New ToolStripDropDown() With {
            .AutoClose = True,
            .AutoSize = False,
            .BackColor = Color.FromArgb(47, 47, 47),
            .DropShadowEnabled = True,
            .Margin = Padding.Empty,
            .Padding = New Padding(1),
            .Size = New Size(RuntimeMeasurementToolsControl.Width + 2, RuntimeMeasurementToolsControl.Height + 2)
        }

        RuntimeMeasurementToolsDropDown.Items.Add(RuntimeMeasurementToolsHost)

        ' Closing keeps a click on the tools button from closing the popup, and Closed refreshes
        ' the button's highlight.
        AddHandler RuntimeMeasurementToolsDropDown.Closing, AddressOf RuntimeMeasurementToolsDropDown_Closing
        AddHandler RuntimeMeasurementToolsDropDown.Closed, AddressOf RuntimeMeasurementToolsDropDown_Closed
        ' Pushes the new control's initial settings to the page at once, so the designer matches
        ' the popup before any change is made.
        ApplyRuntimeMeasurementToolsSettingsToPage()

    End Sub

    ''' <summary>
    ''' Places the popup 5 pixels to the right of the button and keeps it inside the screen's
    ''' working area. For example, with the button's right edge at 1900, a 250-pixel popup and a
    ''' working area ending at 1920, the popup would end at 2155, so it is moved to the button's
    ''' left edge minus 255.
    ''' </summary>
    Private Sub ShowRuntimeMeasurementToolsPopup()

        If _omrMeasurementToolsButton Is Nothing OrElse _omrMeasurementToolsButton.IsDisposed OrElse RuntimeMeasurementToolsDropDown Is Nothing OrElse RuntimeMeasurementToolsDropDown.IsDisposed Then
            Return
        End If

        Dim buttonBounds As Rectangle = _omrMeasurementToolsButton.RectangleToScreen(_omrMeasurementToolsButton.ClientRectangle)
        Dim popupSize As Size = RuntimeMeasurementToolsDropDown.Size
        Dim workingArea As Rectangle = Screen.FromRectangle(buttonBounds).WorkingArea

        Dim popupLeft As Integer = buttonBounds.Right + 5
        Dim popupTop As Integer = buttonBounds.Top

        If popupLeft + popupSize.Width > workingArea.Right Then
            popupLeft = buttonBounds.Left - popupSize.Width - 5
        End If

        ' If flipping to the left still runs past the screen's left edge, the popup is pinned to
        ' that edge.
        If popupLeft < workingArea.Left Then
            popupLeft = workingArea.Left
        End If

        ' Moves the popup up so its bottom meets the working area's bottom, but never above the
        ' working area's top.
        If popupTop + popupSize.Height > workingArea.Bottom Then
            popupTop = Math.Max(workingArea.Top, workingArea.Bottom - popupSize.Height)
        End If

        RuntimeMeasurementToolsDropDown.Show(New Point(popupLeft, popupTop))

        If _omrMeasurementToolsButton IsNot Nothing Then
            ' The button stays highlighted while the popup is open; the Closed handler recomputes
            ' the highlight afterwards.
            _omrMeasurementToolsButton.IsActive = True
        End If

    End Sub

    ''' <summary>
    ''' Reacts to any change made in the tools control. Only a change between None and an active
    ''' mode switches other modes; every change, such as a color or display mode, is forwarded to
    ''' the page.
    ''' </summary>
    Private Sub RuntimeMeasurementToolsControl_SettingsChanged(sender As Object, e As EventArgs)

        If RuntimeMeasurementToolsControl Is Nothing OrElse RuntimeMeasurementToolsControl.IsDisposed Then
            Return
        End If

        ' The mode is being turned off because another tool is taking over. Only the flag is
        ' cleared and the page synced; SetOMRCursorMode(True) is skipped so the incoming tool's
        ' state is not overwritten.
        If _omrMeasurementExternalToolTransition Then
            _omrMeasurementInteractionActive = False
            ApplyRuntimeMeasurementToolsSettingsToPage()
            UpdateRuntimeMeasurementToolsButtonVisual()
            Return
        End If

        Dim interactionModeActive As Boolean =
            RuntimeMeasurementToolsControl.ActiveMode <> OMRMeasurementToolMode.None

        ' Going from None to a mode turns off competing modes once. Going from a mode back to None
        ' restores cursor mode. Changes between two active modes fall through to the sync below.
        If interactionModeActive AndAlso Not _omrMeasurementInteractionActive Then
            DeactivateCompetingModesForMeasurement()
            _omrMeasurementInteractionActive = True
        ElseIf Not interactionModeActive AndAlso _omrMeasurementInteractionActive Then
            _omrMeasurementInteractionActive = False
            SetOMRCursorMode(True)
        End If

        ApplyRuntimeMeasurementToolsSettingsToPage()
        UpdateRuntimeMeasurementToolsButtonVisual()

    End Sub

    ''' <summary>
    ''' Called when another tool takes over. It closes the popup, turns off the measurement mode
    ''' with the transition flag set, turns off the page's measurement pointer input, and resyncs
    ''' the page and button.
    ''' </summary>
    Private Sub DeactivateRuntimeMeasurementInteractionForExternalTool()

        ' Cleared first, so a later mode change in the popup is treated as a fresh start and turns
        ' off competing modes again.
        _omrMeasurementInteractionActive = False

        If RuntimeMeasurementToolsDropDown IsNot Nothing AndAlso Not RuntimeMeasurementToolsDropDown.IsDisposed AndAlso RuntimeMeasurementToolsDropDown.Visible Then
            RuntimeMeasurementToolsDropDown.Close(ToolStripDropDownCloseReason.CloseCalled)
        End If

        If RuntimeMeasurementToolsControl IsNot Nothing AndAlso Not RuntimeMeasurementToolsControl.IsDisposed AndAlso
           RuntimeMeasurementToolsControl.ActiveMode <> OMRMeasurementToolMode.None Then

            ' Any SettingsChanged raised while DeactivateInteractiveMode runs sees this flag. The
            ' Catch clears it before rethrowing, so a failed call cannot leave the handler stuck
            ' in transition handling.
            _omrMeasurementExternalToolTransition = True
            Try
                RuntimeMeasurementToolsControl.DeactivateInteractiveMode()
            Catch
                _omrMeasurementExternalToolTransition = False
                Throw
            End Try
            _omrMeasurementExternalToolTransition = False

        End If

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.DeactivateRuntimeMeasurementPointerInput()
        End If

        ApplyRuntimeMeasurementToolsSettingsToPage()
        UpdateRuntimeMeasurementToolsButtonVisual()

    End Sub

    ''' <summary>
    ''' Turns off editing/selection tools before the measurement tool starts
    ''' capturing mouse clicks.
    ''' </summary>
    Private Sub DeactivateCompetingModesForMeasurement()

        ' Cursor mode is turned off unconditionally. Each of the other modes is turned off only if
        ' its flag shows it is on.
        SetOMRCursorMode(False)

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        ' The bubble selection flag and button state are cleared here directly, before
        ' ApplyOMRBubbleSelectionModeAsync applies the change.
        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False
            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If
            ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Puts the designer back on the Select tool with runtime move and resize off, so clicks
        ' reach the measurement tool.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
            UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
        End If

    End Sub

    ''' <summary>
    ''' Forwards the popup's request to remove the most recent measurement overlay; nothing happens
    ''' if the designer is missing.
    ''' </summary>
    Private Sub RuntimeMeasurementToolsControl_ClearLastRequested(sender As Object, e As EventArgs)

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ClearLastRuntimeMeasurementOverlay()
        End If

    End Sub

    ''' <summary>
    ''' Forwards the popup's request to remove all measurement overlays; nothing happens if the
    ''' designer is missing.
    ''' </summary>
    Private Sub RuntimeMeasurementToolsControl_ClearAllRequested(sender As Object, e As EventArgs)

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ClearAllRuntimeMeasurementOverlays()
        End If

    End Sub

    ''' <summary>
    ''' Sends the active mode, center-line options, display mode and color to the designer. Every
    ''' handler that changes measurement state calls this.
    ''' </summary>
    Private Sub ApplyRuntimeMeasurementToolsSettingsToPage()

        If RuntimeMeasurementToolsControl Is Nothing OrElse RuntimeMeasurementToolsControl.IsDisposed OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        UserControlomrPageDesigner1.ConfigureRuntimeMeasurementTools(RuntimeMeasurementToolsControl.ActiveMode, RuntimeMeasurementToolsControl.ShowHorizontalCenter, RuntimeMeasurementToolsControl.ShowVerticalCenter, RuntimeMeasurementToolsControl.DisplayMode, RuntimeMeasurementToolsControl.MeasurementColor)

    End Sub

    ''' <summary>
    ''' Without this cancel, the mouse-down on the button would close the popup first, and the
    ''' button's Click would then find it hidden and open it again.
    ''' </summary>
    Private Sub RuntimeMeasurementToolsDropDown_Closing(sender As Object, e As ToolStripDropDownClosingEventArgs)

        ' A click on the tools button is left to the button's Click handler, which closes the popup.
        If e.CloseReason = ToolStripDropDownCloseReason.AppClicked AndAlso _omrMeasurementToolsButton IsNot Nothing AndAlso Not _omrMeasurementToolsButton.IsDisposed AndAlso
           _omrMeasurementToolsButton.RectangleToScreen(_omrMeasurementToolsButton.ClientRectangle).Contains(Control.MousePosition) Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Once the popup is hidden, the button stays highlighted only if a measurement mode is still
    ''' active.
    ''' </summary>
    Private Sub RuntimeMeasurementToolsDropDown_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs)

        UpdateRuntimeMeasurementToolsButtonVisual()

    End Sub

    ''' <summary>
    ''' The button is active when the popup is visible or a measurement mode other than None is set;
    ''' a missing or disposed popup or control counts as False for that part.
    ''' </summary>
    Private Sub UpdateRuntimeMeasurementToolsButtonVisual()

        If _omrMeasurementToolsButton Is Nothing OrElse _omrMeasurementToolsButton.IsDisposed Then
            Exit Sub
        End If

        Dim popupVisible As Boolean =
            RuntimeMeasurementToolsDropDown IsNot Nothing AndAlso
            Not RuntimeMeasurementToolsDropDown.IsDisposed AndAlso
            RuntimeMeasurementToolsDropDown.Visible

        Dim toolActive As Boolean =
            RuntimeMeasurementToolsControl IsNot Nothing AndAlso
            Not RuntimeMeasurementToolsControl.IsDisposed AndAlso
            RuntimeMeasurementToolsControl.ActiveMode <> OMRMeasurementToolMode.None

        _omrMeasurementToolsButton.IsActive = popupVisible OrElse toolActive

    End Sub

    ''' <summary>
    ''' Decodes an embedded PNG for the button. Image.FromStream needs its stream to stay open for
    ''' the image's lifetime, so the image is copied into a new Bitmap and both the stream and the
    ''' original can be disposed. On failure the button keeps its current image.
    ''' </summary>
    Private Sub SetOMRMeasurementToolsButtonImage()

        If _omrMeasurementToolsButton Is Nothing Then
            Exit Sub
        End If

        Try

            Dim pngBytes As Byte() = System.Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAEAAAABACAYAAACqaXHeAAAACXBIWXMAAAHYAAAB2AH6XKZyAAAAGXRFWHRTb2Z0d2FyZQB3d3cuaW5rc2NhcGUub3Jnm+48GgAADglJREFUeJztmmlYVFeax/93qbq1LxTFXixSVYosKoggyiKRaGLHMcbpmPQk6YxPJp1k0hlnNFtnMd3pSSbpTsbYbZukTTpOkm7TSbon44YaFVxBBFRAsNgpoNiKgqqiqOXWnQ9l0ViCoiL6PM3vE/ecdznvy7nnvuecAqaZZppppplmmmn+TiGm0Fc+gMUA4gDYAJwD8FcAPVM4httCGnzBcnwe7YyLCm4PCZL2AeAA2AG8BoC6nQO8lawAMKSLVbfW7tp0gqve6uCqt3Jc9VZu6Mx/GzY8XnAcvkR8A4C8HQO8kVdAA2A5gFwAswHEAlBe6nMA6ARQB6AGwBO56Trj4U/XawgC0rGMFZcZinIfez8XvpnwixsYz00x0alHALgPwFYAmwGsFIok6tDwOEt0XIIxUqNvjtDomoJCIlqlsiAn6/GEO51DPwAgIAlCGaKSmZJ04TyCIPiBhmMiVLG2oeETJyubHgDwEYChyQpuooFdiwwAvwWQJpYo2vRJGQ3q0OhYkiRjr6bEgbP0dRu76i+URVrM3RKFVMh98uYjjfcvnTsj0K/D6b4oSn1OD2AdgE9uMJYb4moJoAH8HMALQpHUlJZ1T5NEqszE+LOGG8+e2+Voqig5oDL3dsqWLNDb92x7ZlDA8MJHy6iyNlrMA/YdAJ67gThumPESIAHwLYACfVJG8Qz93DRwEPs7WdZzsbfL2NHeWqu0WweChh22YK+XZRiBqEcokvYHh2p6IqP1AoFQkgxAcEmN6+lqqz13+uAslVzAnf32Z60hKmms36Z2+WvtDW29hfDNgiljrARIABwgSDItK++BUqk8aJG/Y3h4qKyipFA2YO7WUyTBFsxT16RqZYP6KIlbIqTR1DlEVrdahd+dMunMVreCpvnW5LQlZ0IjY9P9CfS43S3Hvt8ZSRMeqvp/X62PjgjSARhi5v6Udrk9bwN4fWpC9xGYAArAHoIkl+Tc/VCFUChZAAAcx3WfLT3QbupompcYI23esWFe29x4WSJJEEHj2HV3W5zn3/yTwfmb75oyGYG4JyN3VfOIPZY1HTv0dZCAdvNaDv6ys6bR1LDgh29nA8gBcPSWRTsGgQn4BYBXFt215phUploMAKzHXXvs+z/LeJxDtu8/M8oXzgpaCIA3UQfWIU/1fZtKieIq86x5mcuPhoRF5wIAy7LtR/buCNdFqzyDdofFaLIYAaQD8E5SbBNi9IKWBuAz3ez042GR8dkA4GE9dYf3/o8mQoGhhk+X9s4IE8/HdVZtDI8M+XGBRub2cKe/2leSLZTIjsjkqliSJGUhYTG1Z86UhA3ahhkAqwC0T1pkE2R0MN8IhGImNfNuDUAwANdz9OBOOlpFOgzb8wUMj4y5CT90/txgjURAF3+++3ROeKT2JJ8RaPiMUA2g1tzbqQLwAW7DvsBfft4NYGFq5jIDQEgB4FzZoRba65Cf25o7RJKEejKcbVgTn/XAovDKE0e+mcdxXiMAaGelBVM0bwjAK5Ph43rxJ+CnQpGkU6ZQZwCAy+mo6Girn//dpvQyIUPpx1LkOFiKq/qKf/RORdmcp4sa4378fUfBS6eqfl/YUmR3snXj+KN3vpQWIeBxXkPN6RYAAEEEJyRnnQHwjwDCx9G7ZZAAQgAs08/OqMOlxe1s6UG+PlLclpcSvHAspdKL/UfVa/dxuRtP5OyqGFYM8uJMVFBCY1W3xP3kluoM6f179Bu315zgOG4wUJeiiNCPn0s53WQ4u9DLeuoBICJaFwVf4fXQLYt0HGgABQBodURsOABwHNvS19uR+Jd3s4rh2/hcxrY9zUVPbTmfGxYZX16Ql9dDUbQegPZvEpzVZGw89d63h7IOnOkxlv8mx0WSRPBoG2tzo+Y+9uuzbGdHozFSo9eSJKWVB4VcHDB33wPgvVsY7xWQALJ5fKGZpmgdAPR1dzQTBLishCBtoHBJraX4qS3ncxNSsormLlg691LwARDSsKj4vCX3PlJb1eYI/cHrpR0A2MskCCjuzwo731J/fiTB4VFaI4BFmOKzARJAolIV2nLpb3Qa60ULZioMFEVEjBbkOM58z6un5oRrtGUx8cnZPnmup/Fi5dGiwi9M3+/6dKCyZH+F2zlcCQA8niAla8nqs3vLulPKGywnAx3/ZEWMddDSGw9wPQCgCo5kAAjhOzGaMkgAsXKF2uZvsNks8nkz5OZAwYMVvef7bW5ZcmqeEgDJcVx38f6dzua60xnr7gpufvPR+LNirivk0N4dKfZBywkAEEsUWaqQqKonN58PC7SnDZcIAYD1eHoBgBGKhJe6pjwBMr5AMFJ9OWzWYF2kxBkouHV3i1ypCq8lSSoeABrrKupYl1XdvXPZxS1PJ2c+v0abY9ier1iWqq4+VfyXRICzAoB2Vqq5zGDRejxcx2h7SglPBgAut9MKABTFE13qkt2aUMeGBMCQJM35G9wepzREwecCBc83DoQEhUT0+p9bGqoS198/o0wuopP8bQRBiD/bMM/jdrvkDof9AgBIZEoFAPTb3V2j7fF5pBgAWJfLDQAkCf8MEGIK8dUBATuCsbaItmEPw6P/lhiPxymJCRV6AuWkQloKAKzH7QuMoPgAMOxir5AFfIcIt5MJH0RGq0Vmm9Xi39tDERRm2LarRQPgstdlX1mXEQBEIlkoADhdzgEAUEr4kkkZ8SQz4QT8MCei02Ssnw1gGABS0pbYzjYNxj38X2eqBofc1S6Pt3VXienI2rfLszRxs0tIitICgKnN4FJIeIMSoW/tuNOgAdCG6tLZxqbaCwDAeb2zTBaXKlBw3fJoxcbtNZK+nvYilToyVyCSZGTk/EPxV0d3z//jkX3+BSw6KjahJHFOdoLPFmdqqCtPe/3h+DMAsqcsquuABkBFqITCtMRwBwCU13icr+2oTX70rqgmtZw/8klSSngpjy3VnP788L75+fc+WkvRvFlKVVjO0pX/bB6yDVSyHrdXJFWqaYrOuKTirijdb2JoTvbyg7rr+e8/CMC/sAoAJAM4Pap/PoBq+I7gAd/RfDcA/wIdBV9J3zRKJwG+nWYvLqeWBoCfrM3p3/j40lQAYFlv/6wVb9Bzni6KafrD0m6GR4T4pT9ZP0d78oLZcqTwy9BF+WtOC4TidAJEkFiiyBptleO4rorS/Z09puY5Fz5acpKiiCxcA6/XSwOAWEAVMDxyMQA43V6efZgVy8X0fIokvF4OpMXmlokFVCbDI90A0G9zy/k06RILKAcAWB2smOM4QiaiR2qbfptbQZIUS9O01d/m8XgELMtydOBAKIpUln39YlvM0leiFv/HUVnp5pwhgoAIAEiSUNZ8lD+c9/zxniP7Pk8Pi4wvj9fPGxJJZCqCJPkul7PfZGwYMtSUpvEo78yq3+Udmxklua6pv/uNjJbcFJUeAGrbbCcS/uVwVtcfl/UxPDLO5fG2Mvftlp16P7syKVa6CADUawvNr6zVVz23Ki4HAB55p6LM1O8UHHgrc+TzrH6w0KudnWrKzs6O9LfV1NQc2b1798IrEgAAcolQc/LLjYbkVW/q/umd8v4vXkgV4tLXkSIRfvRXi4IOVfYWPbnlXPzxw19HjdYVCyj7C2viKt94ZGYMTZHZAMB60VlSazaEKBieNkK8AHfQXeCYCQCAhBlhuh1vPdbwo+c/jU/TyVv+fXX86BMhJn9ucK5hez6GXd76ngGX2enxelVSnlgp4Wnh29QAAFweb2vYQ/vl/TZ3DgA8eW9MybZnUzIC/d0uxk0AADy8Ij2+vKatc8PvD8ak6RSG3GSVLlBGwCe1GrVgLHUAwM6ijsaBITarYOU6g6mjsf3DPYfzPngqqRUgpvJqflyuqAN6+q0VW744UrTvWE0RAPuvNq4OLliYYF3+yilde99w4/U6EDIUOI6jXE5H/7DdSgMARZITOlWWi3kMRRIsj/aVzTRFiimSYBUSeuSOUS1nrGFKZmQvE6ZiXOEqxjGWvbG4bAbUt/ac0t+7KYOm+QMej0tasHBWTeHHzybu/fAZdvbKn7vTni2ObfrD0i4hnwydqIPVWWFJughRR1HhlwsA4IOnkoooErmsF23X0g0PYtLcu1aYCQIhAEASUPmeiXS/TPWHeQpiVI3x7rrZqQg4f7galyXgZ5u/48vkwfULl6yOtVr6Tu4//PViu8NVJxbyZ5b/+eW2qPyXIzP/7aiycmuujfDdIF0TkiSCaz9eYu/sd5bJhDyxREjlTnRwAEAEXL5c8QzIA1TGfx/HGt/oB6mI8bjdLiHHcSa7zeIBAJoiGQAQCfmasq9erL/QZuev2lTK4jqyTBCEOCJIMF8ipBKuZ3BTAQ0AnNf3Cv36hQdEf9pbpiz860diAJqXnlh+nOHTIyv6DE2w/pvNTxhWPrNNR9zzfzfrWwMAJEHe1sWQBuCta+4WAoBcIkyynHqvvaLOWB4VKheFB8uvqODuy0vRZadpjeUX+9iZSZnNN+OcoiiIpYp5AOB0OIYAIFg+4Vu3SYEGYPz2QIVm22sPdfN4VAhNk5HpidGRV1OSigVmqVTB+u/5JoP62jNBAj6JBI0s5NrSkwcJ4F8tVgcxZ/UvlRcaTQaO4+xT6N/r8bjaas4e6+pou6h66/GEZpKEYgr9jxz+rAfwLu6gEnWyyczMbL/aXuB9AJ8BeB6+rehEDkoaABhvclxJAEQADAD6b9LW1XiVYZh2AFe82qPrADOAF2/hIG4nGyiKGh6r47b8OPFO4o7YkEwBPQzDMFKp1OJvsNvtMofDIfh7ScB6AGPddFdM9UCmmWaaaaaZZppp7hj+H4ugD0ArL0ySAAAAAElFTkSuQmCC")
            Using memoryStream As New MemoryStream(pngBytes),
                  originalImage As System.Drawing.Image = System.Drawing.Image.FromStream(memoryStream)
                _omrMeasurementToolsButton.ToolImage = New Bitmap(originalImage)
            End Using

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Detaches this file's handlers, closes and disposes the popup, and clears the popup fields
    ''' and both flags. The guide settings are not saved here.
    ''' </summary>
    Private Sub FormOMRDesigner_MeasurementToolsPanelBridge_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If _omrMeasurementToolsButton IsNot Nothing Then
            RemoveHandler _omrMeasurementToolsButton.Click, AddressOf OMRMeasurementToolsButton_Click
        End If

        If RuntimeMeasurementToolsControl IsNot Nothing AndAlso Not RuntimeMeasurementToolsControl.IsDisposed Then
            RemoveHandler RuntimeMeasurementToolsControl.SettingsChanged, AddressOf RuntimeMeasurementToolsControl_SettingsChanged
            RemoveHandler RuntimeMeasurementToolsControl.ClearLastRequested, AddressOf RuntimeMeasurementToolsControl_ClearLastRequested
            RemoveHandler RuntimeMeasurementToolsControl.ClearAllRequested, AddressOf RuntimeMeasurementToolsControl_ClearAllRequested
        End If

        If RuntimeMeasurementToolsDropDown IsNot Nothing AndAlso Not RuntimeMeasurementToolsDropDown.IsDisposed Then
            RuntimeMeasurementToolsDropDown.Close()
            RuntimeMeasurementToolsDropDown.Dispose()
        End If

        RuntimeMeasurementToolsDropDown = Nothing
        RuntimeMeasurementToolsHost = Nothing
        RuntimeMeasurementToolsControl = Nothing
        _omrMeasurementInteractionActive = False
        _omrMeasurementExternalToolTransition = False

    End Sub

    ''' <summary>
    ''' BeginInvoke queues the initialization on the message loop, so it runs after the Shown event
    ''' has finished rather than inside it.
    ''' </summary>
    Private Sub OMRHints_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        BeginInvoke(New MethodInvoker(AddressOf OMRHints_Initialize))

    End Sub

    ''' <summary>
    ''' Runs once, because a created timer makes later calls return at once. Tooltips are attached
    ''' only to the badges that were found. OMRHints_Refresh is called before the timer starts, so
    ''' the first state does not wait for a tick.
    ''' </summary>
    Private Sub OMRHints_Initialize()

        If IsDisposed OrElse OMRHintsTimer IsNot Nothing Then
            Return
        End If

        OMRHints_ExpandBottomPanelOnce()

        OMRHintsCtrlPicture = OMRHints_FindPicture("PictureBoxctrl")
        OMRHintsAltPicture = OMRHints_FindPicture("PictureBoxalt")
        OMRHintsShiftPicture = OMRHints_FindPicture("PictureBoxshift")

        OMRHints_InstallReadableBadge(OMRHintsCtrlPicture, "ctrl.png", "Ctrl")
        OMRHints_InstallReadableBadge(OMRHintsAltPicture, "alt.png", "Alt")
        OMRHints_InstallReadableBadge(OMRHintsShiftPicture, "shift.png", "Shift")

        OMRHintsToolTip = New ToolTip() With {
            .InitialDelay = 300,
            .ReshowDelay = 120,
            .AutoPopDelay = 9000,
            .ShowAlways = True
        }

        If OMRHintsCtrlPicture IsNot Nothing Then
            OMRHintsToolTip.SetToolTip(
                OMRHintsCtrlPicture,
                "Ctrl: Horizontal movement, multi-selection, or create bubbles by dragging a question (depending on the tool)"
            )
        End If

        If OMRHintsShiftPicture IsNot Nothing Then
            OMRHintsToolTip.SetToolTip(
                OMRHintsShiftPicture,
                "Shift: Vertical movement or add an object to the selection"
            )
        End If

        If OMRHintsAltPicture IsNot Nothing Then
            OMRHintsToolTip.SetToolTip(
                OMRHintsAltPicture,
                "Alt: Enable object snapping when Object Snap is active"
            )
        End If

        OMRHintsTimer = New Timer With {
            .Interval = 240
        }
        AddHandler OMRHintsTimer.Tick, AddressOf OMRHints_Tick

        OMRHints_Refresh()
        OMRHintsTimer.Start()

    End Sub

    ''' <summary>
    ''' Enlarges the bottom panel once to min(max(18, client height \ 3), ceiling(height * 1.2)).
    ''' With a 900-pixel client, for example, a 150-pixel panel becomes 180, a 280-pixel panel
    ''' becomes 300, and a 300-pixel panel is left alone.
    ''' </summary>
    Private Sub OMRHints_ExpandBottomPanelOnce()

        If OMRHintsBottomHeightAdjusted OrElse IsDisposed OrElse PanelBottom Is Nothing OrElse PanelBottom.IsDisposed OrElse Not IsInitialLayoutRestored Then
            Return
        End If

        ' The persisted flag makes the enlargement happen in only one session; later sessions just
        ' mark it as done.
        If ProgramSettings IsNot Nothing AndAlso ProgramSettings.GetBoolean("ModifierHints", "BottomHeightPlus20Applied", False) Then
            OMRHintsBottomHeightAdjusted = True
            Return
        End If

        Dim currentHeight As Integer = PanelBottom.Height

        If currentHeight <= 0 Then
            Return
        End If

        Dim targetHeight As Integer = Math.Min(Math.Max(18, ClientSize.Height \ 3), CInt(Math.Ceiling(currentHeight * 1.2)))

        ' When no growth is possible, the flags stay unset, so a later call or session can try
        ' again.
        If targetHeight <= currentHeight Then
            Return
        End If

        PanelBottom.Height = targetHeight
        OMRHintsBottomHeightAdjusted = True

        If ProgramSettings IsNot Nothing Then
            Try
                ' Stores the new height under Panels/BottomHeight together with the done flag; any
                ' save error is swallowed, and the in-memory flag is already set.
                ProgramSettings.SetInteger("Panels", "BottomHeight", PanelBottom.Height)
                ProgramSettings.SetBoolean("ModifierHints", "BottomHeightPlus20Applied", True)
                ProgramSettings.Save()
            Catch ex As Exception

            End Try
        End If

    End Sub


End Class
