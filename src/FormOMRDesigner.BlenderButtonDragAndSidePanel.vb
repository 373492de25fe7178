' Adds runtime behaviour to the designer form: a vertical column of floating viewport buttons
' pinned to the workspace's right edge, a collapsible side panel with its pull tab, and deferred
' binding of the bubble-highlighter button. The pan, zoom and grid buttons share one pattern. A
' left mouse-down records the starting screen Y and the starting value, then captures the mouse.
' Mouse-move turns the vertical distance into a new zoom percent or grid opacity, and mouse-up or
' loss of capture clears the drag flag. The side panel is built once, after the form is first
' shown, and re-laid out whenever the workspace resizes, the workspace page changes or the tab is
' clicked; an application message filter collapses it on clicks elsewhere in the form, and it
' stays hidden while the sheet designer page is selected. Button-binding retries run on a
' UI-thread timer every 150 ms, for at most 60 ticks.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Devices


Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Side panel width in 96-DPI units; ScaleBlenderSideValue converts it, with a 140-pixel floor
    ''' applied in the layout.
    ''' </summary>
    Private Const BlenderSidePanelLogicalWidth As Integer = 170
    ''' <summary>
    ''' Caps the side panel at half of the workspace client width, so on narrow workspaces the panel
    ''' shrinks below its scaled width.
    ''' </summary>
    Private Const BlenderSidePanelMaximumWorkspaceRatio As Double = 0.5R
    ''' <summary>
    ''' Top of the first floating button in the workspace; each following button sits 29 pixels
    ''' lower.
    ''' </summary>
    Private Const BlenderViewportButtonTopOffset As Integer = 96
    Private Const BlenderViewportZoomIconFileName As String = ""
    Private Const BlenderViewportPanIconFileName As String = ""
    Private Const BlenderViewportGridIconFileName As String = ""
    Private RuntimeBlenderViewportButtonsInstalled As Boolean
    Private RuntimeBlenderViewportStateHooked As Boolean
    Private RuntimeBlenderViewportButtonToolTip As ToolTip
    Private RuntimeBlenderButtonImageDisposeHooked As Boolean
    Private ReadOnly RuntimeBlenderOwnedButtonImages As New List(Of Image)()
    Private RuntimeBlenderFullScreenButtonAdded As Boolean
    Private RuntimeBlenderZoomBarVisibilityHooked As Boolean
    ''' <summary>
    ''' Pan drag state; cleared, together with the last screen point, when the drag ends or the
    ''' button loses capture.
    ''' </summary>
    Private RuntimeBlenderPanButtonDragActive As Boolean
    Private RuntimeBlenderPanButtonLastScreenPoint As Point
    Private RuntimeBlenderZoomButtonDragActive As Boolean
    ''' <summary>
    ''' Zoom percent and screen Y captured on mouse-down; every mouse-move measures from these, not
    ''' from the previous move, so small rounding steps never accumulate.
    ''' </summary>
    Private RuntimeBlenderZoomButtonDragStartPercent As Integer
    Private RuntimeBlenderZoomButtonDragStartScreenY As Integer
    Private RuntimeBlenderGridDragActive As Boolean
    ''' <summary>
    ''' Grid opacity drag baseline, measured the same way as the zoom drag.
    ''' </summary>
    Private RuntimeBlenderGridDragStartOpacityPercent As Integer
    Private RuntimeBlenderGridDragStartScreenY As Integer
    ''' <summary>
    ''' Marks that the current press turned into a real drag, so the click that follows it can be
    ''' told apart from a plain click; reset on every new press.
    ''' </summary>
    Private RuntimeBlenderGridSuppressNextClick As Boolean
    Private RuntimeBlenderSidePanel As Panel
    Private RuntimeBlenderSideSeparator As Panel
    Private RuntimeBlenderSideTab As OMRBlenderSideTabControl
    ''' <summary>
    ''' Remembered expand state; it survives page switches, so the panel reappears after leaving the
    ''' sheet designer page if it was open before.
    ''' </summary>
    Private RuntimeBlenderSidePanelExpanded As Boolean
    Private RuntimeBlenderSidePanelInstalled As Boolean
    Private RuntimeBlenderSidePanelOutsideClickFilter As OMRBlenderSidePanelOutsideClickMessageFilter
    ''' <summary>
    ''' Coalesces several qualifying messages into a single deferred collapse until the queued call
    ''' runs.
    ''' </summary>
    Private RuntimeBlenderSidePanelOutsideCloseQueued As Boolean
    Private RuntimeFullScreenObjectToolboxInstalled As Boolean
    Private RuntimeFullScreenObjectToolboxParked As Boolean


    ' Runtime handlers for SideBlender's Blender-style viewport cap buttons and floating side panel.

    Private Sub RuntimeBlenderPanButton_MouseCaptureChanged(sender As Object, e As EventArgs)

        ' Capture can be lost without a MouseUp, for example when another window takes it; this
        ' ends the pan drag in that case.
        If Not RuntimeBlenderPanButtonDragActive Then
            Return
        End If

        Dim panButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If panButton Is Nothing OrElse Not panButton.Capture Then
            RuntimeBlenderPanButtonDragActive = False
            RuntimeBlenderPanButtonLastScreenPoint = Point.Empty
        End If

    End Sub

    ''' <summary>
    ''' Clears the drag state before releasing capture, so the capture-changed event raised by the
    ''' release finds no active drag.
    ''' </summary>
    Private Sub EndRuntimeBlenderPanButtonDrag(panButton As OMRBlenderViewportFloatingButton)

        RuntimeBlenderPanButtonDragActive = False
        RuntimeBlenderPanButtonLastScreenPoint = Point.Empty

        If panButton IsNot Nothing AndAlso Not panButton.IsDisposed AndAlso panButton.Capture Then
            panButton.Capture = False
        End If

    End Sub

    ''' <summary>
    ''' The pan button's double-click shows or hides the active viewport's scrollbars, and its lit
    ''' state then tracks whether the scrollbars are hidden.
    ''' </summary>
    Private Sub RuntimeBlenderPanButton_DoubleClick(sender As Object, e As EventArgs)

        If Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        SetActiveBlenderViewportScrollbarsVisible(Not ActiveBlenderViewportScrollbarsVisible())
        ApplyRuntimeBlenderPanButtonActiveVisual()

    End Sub

    ''' <summary>
    ''' Flips full-screen, keeps the older toolbar toggle hidden and then swaps the camera button's
    ''' image to match the new state.
    ''' </summary>
    Private Sub ToggleWorkspaceFullScreenFromRuntimeBlenderButton()

        SetWorkspaceFullScreen(Not IsWorkspaceFullScreen, True)
        HideLegacyWorkspaceFullScreenButton()
        UpdateRuntimeBlenderFullScreenButtonImage()

    End Sub

    ''' <summary>
    ''' Defers the image refresh and the hiding of the older button to a later message-loop turn;
    ''' the two catches cover a handle destroyed between the checks and BeginInvoke.
    ''' </summary>
    Private Sub QueueRuntimeBlenderFullScreenButtonIntegration(attempt As Integer)

        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        Try
            BeginInvoke(New MethodInvoker(Sub()

                                              ' Resets the added flag before the image and
                                              ' visibility are reapplied.
                                              RuntimeBlenderFullScreenButtonAdded = False
                                              UpdateRuntimeBlenderFullScreenButtonImage()
                                              HideLegacyWorkspaceFullScreenButton()

                                          End Sub))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try

    End Sub

    ''' <summary>
    ''' Visible, Enabled and TabStop are all turned off so the older button can be neither seen,
    ''' clicked nor reached by keyboard.
    ''' </summary>
    Private Sub HideLegacyWorkspaceFullScreenButton()

        If ImageButtonToggleWorkspaceFullScreen Is Nothing OrElse ImageButtonToggleWorkspaceFullScreen.IsDisposed Then
            Return
        End If

        ImageButtonToggleWorkspaceFullScreen.Visible = False
        ImageButtonToggleWorkspaceFullScreen.Enabled = False
        ImageButtonToggleWorkspaceFullScreen.TabStop = False

    End Sub

    ''' <summary>
    ''' Only the first live button with the Camera icon is updated, because Exit For stops the loop;
    ''' without one, nothing changes.
    ''' </summary>
    Private Sub UpdateRuntimeBlenderFullScreenButtonImage()

        For Each blenderButton As OMRBlenderViewportFloatingButton In RuntimeBlenderViewportButtons
            If blenderButton Is Nothing OrElse blenderButton.IsDisposed Then
                Continue For
            End If

            If blenderButton.IconType <> OMRBlenderViewportButtonIcon.Camera Then
                Continue For
            End If

            If IsWorkspaceFullScreen Then
                blenderButton.CustomImage = WorkspaceFullscreenRestoreImage
            Else
                blenderButton.CustomImage = WorkspaceFullscreenExpandImage
            End If

            ' Keeps the accessible name in step with the image, naming the action the next click
            ' will take.
            blenderButton.AccessibleName = If(IsWorkspaceFullScreen, "Restore interface", "Expand workspace")
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Only a left press with an active viewport starts a grid drag; the opacity read here becomes
    ''' the baseline for every later move.
    ''' </summary>
    Private Sub RuntimeBlenderGridButton_MouseDown(sender As Object, e As MouseEventArgs)

        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        Dim gridButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If gridButton Is Nothing Then
            Return
        End If

        RuntimeBlenderGridDragActive = True
        RuntimeBlenderGridSuppressNextClick = False
        RuntimeBlenderGridDragStartScreenY = gridButton.PointToScreen(e.Location).Y
        RuntimeBlenderGridDragStartOpacityPercent = GetActiveBlenderViewportGridOpacityPercent()
        ' Capturing keeps MouseMove arriving even after the pointer leaves the 24-pixel button.
        gridButton.Capture = True

    End Sub

    Private Sub RuntimeBlenderGridButton_MouseMove(sender As Object, e As MouseEventArgs)

        ' Vertical drag changes active editable image grid opacity.

        If Not RuntimeBlenderGridDragActive OrElse e Is Nothing OrElse Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        Dim gridButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If gridButton Is Nothing Then
            Return
        End If

        Dim screenY As Integer = gridButton.PointToScreen(e.Location).Y
        ' Upward motion gives a positive delta, so dragging up raises opacity.
        Dim deltaY As Integer = RuntimeBlenderGridDragStartScreenY - screenY

        ' A 4-pixel dead zone keeps a plain click from changing opacity or counting as a drag.
        If Math.Abs(deltaY) < 4 Then
            Return
        End If

        RuntimeBlenderGridSuppressNextClick = True

        ' Two pixels per percent, rounded away from zero: 20 px up gives +10, 5 px gives +3 and -5
        ' px gives -3; with a start of 40 and 20 px up, the new opacity is 50.
        Dim percentDelta As Integer = CInt(Math.Round(deltaY / 2.0R, MidpointRounding.AwayFromZero))
        Dim nextOpacityPercent As Integer = RuntimeBlenderGridDragStartOpacityPercent + percentDelta

        ' Opacity changes are made visible by turning the grid on first if it is hidden.
        If Not ActiveBlenderViewportGridVisible() Then
            SetActiveBlenderViewportGridVisible(True)
        End If

        SetActiveBlenderViewportGridOpacityPercent(nextOpacityPercent)
        ApplyRuntimeBlenderGridButtonActiveVisual()

    End Sub

    Private Sub RuntimeBlenderGridButton_MouseUp(sender As Object, e As MouseEventArgs)

        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Ends the drag even when the sender is not a floating button; the end method accepts
        ' Nothing.
        EndRuntimeBlenderGridButtonDrag(TryCast(sender, OMRBlenderViewportFloatingButton))

    End Sub

    ''' <summary>
    ''' Clears the drag flag when capture is lost without a release, so later moves are ignored.
    ''' </summary>
    Private Sub RuntimeBlenderGridButton_MouseCaptureChanged(sender As Object, e As EventArgs)

        If Not RuntimeBlenderGridDragActive Then
            Return
        End If

        Dim gridButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If gridButton Is Nothing OrElse Not gridButton.Capture Then
            RuntimeBlenderGridDragActive = False
        End If

    End Sub

    Private Sub EndRuntimeBlenderGridButtonDrag(gridButton As OMRBlenderViewportFloatingButton)

        RuntimeBlenderGridDragActive = False

        If gridButton IsNot Nothing AndAlso Not gridButton.IsDisposed AndAlso gridButton.Capture Then
            gridButton.Capture = False
        End If

    End Sub

    ''' <summary>
    ''' The pan button is lit only while a target exists and its scrollbars are hidden.
    ''' </summary>
    Private Sub ApplyRuntimeBlenderPanButtonActiveVisual()

        Dim hasActiveTarget As Boolean = ActiveBlenderViewportTargetAvailable()
        Dim activeValue As Boolean = hasActiveTarget AndAlso Not ActiveBlenderViewportScrollbarsVisible()

        SetRuntimeBlenderButtonActiveVisual(OMRBlenderViewportButtonIcon.Pan, activeValue)

    End Sub

    ''' <summary>
    ''' The grid button is lit only while a target exists and its grid is visible.
    ''' </summary>
    Private Sub ApplyRuntimeBlenderGridButtonActiveVisual()

        Dim hasActiveTarget As Boolean = ActiveBlenderViewportTargetAvailable()
        Dim activeValue As Boolean = hasActiveTarget AndAlso ActiveBlenderViewportGridVisible()

        SetRuntimeBlenderButtonActiveVisual(OMRBlenderViewportButtonIcon.Grid, activeValue)

    End Sub

    ''' <summary>
    ''' Sets the lit state on at most one button, the first live one with the given icon.
    ''' </summary>
    Private Sub SetRuntimeBlenderButtonActiveVisual(iconType As OMRBlenderViewportButtonIcon, activeValue As Boolean)

        For Each blenderButton As OMRBlenderViewportFloatingButton In RuntimeBlenderViewportButtons
            If blenderButton Is Nothing OrElse blenderButton.IsDisposed Then
                Continue For
            End If

            If blenderButton.IconType <> iconType Then
                Continue For
            End If

            blenderButton.IsActiveVisual = activeValue
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Subscribes once; the flag is set only after a successful AddHandler, so a call made while
    ''' the page designer is missing or disposed can retry later.
    ''' </summary>
    Private Sub EnsureRuntimeBlenderZoomBarVisibilityHook()

        If RuntimeBlenderZoomBarVisibilityHooked Then
            Return
        End If

        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        AddHandler UserControlomrPageDesigner1.TemporaryZoomBarVisibilityChanged, AddressOf RuntimeBlenderZoomBarVisibilityChanged
        RuntimeBlenderZoomBarVisibilityHooked = True

    End Sub

    ''' <summary>
    ''' Keeps the zoom button's lit state in step when the page designer shows or hides its
    ''' temporary zoom bar.
    ''' </summary>
    Private Sub RuntimeBlenderZoomBarVisibilityChanged(sender As Object, e As EventArgs)

        ApplyRuntimeBlenderZoomButtonActiveVisual()

    End Sub

    Private Sub RuntimeBlenderZoomButton_DoubleClick(sender As Object, e As EventArgs)

        ' Zoom Fit Page resets an active image view or toggles the temporary zoom-percent bar for active editable views.

        If Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        ResetOrToggleActiveBlenderViewportZoom()
        ApplyRuntimeBlenderZoomButtonActiveVisual()

    End Sub

    ''' <summary>
    ''' The starting zoom percent and screen Y become the fixed baseline for the whole drag.
    ''' </summary>
    Private Sub RuntimeBlenderZoomButton_MouseDown(sender As Object, e As MouseEventArgs)

        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        Dim zoomButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If zoomButton Is Nothing Then
            Return
        End If

        RuntimeBlenderZoomButtonDragActive = True
        RuntimeBlenderZoomButtonDragStartScreenY = zoomButton.PointToScreen(e.Location).Y
        RuntimeBlenderZoomButtonDragStartPercent = GetActiveBlenderViewportZoomPercent()
        zoomButton.Capture = True

    End Sub

    Private Sub RuntimeBlenderZoomButton_MouseMove(sender As Object, e As MouseEventArgs)

        ' Moves outside an active drag, or without a viewport target, are ignored.
        If Not RuntimeBlenderZoomButtonDragActive OrElse e Is Nothing OrElse Not ActiveBlenderViewportTargetAvailable() Then
            Return
        End If

        Dim zoomButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If zoomButton Is Nothing OrElse zoomButton.IsDisposed Then
            RuntimeBlenderZoomButtonDragActive = False
            Return
        End If

        ' A release that happened outside the capture, or lost capture, is caught here: the left
        ' button is no longer held, so the drag is ended instead of applied.
        If CInt(e.Button And MouseButtons.Left) <> CInt(MouseButtons.Left) OrElse Not zoomButton.Capture Then
            EndRuntimeBlenderZoomButtonDrag(zoomButton)
            Return
        End If

        Dim screenY As Integer = zoomButton.PointToScreen(e.Location).Y
        ' Two pixels per percent, measured from the press point: starting at 100 % and moving 41
        ' px up gives 20.5, rounded to 21, so 121 %; unlike the grid drag there is no dead zone.
        Dim percentDelta As Integer = CInt(Math.Round((RuntimeBlenderZoomButtonDragStartScreenY - screenY) / 2.0R, MidpointRounding.AwayFromZero))
        Dim nextPercent As Integer = RuntimeBlenderZoomButtonDragStartPercent + percentDelta

        ' Skips the setter and the visual refresh when the rounded percent has not changed since
        ' the last move.
        If GetActiveBlenderViewportZoomPercent() <> nextPercent Then
            SetActiveBlenderViewportZoomPercent(nextPercent)
            ApplyRuntimeBlenderZoomButtonActiveVisual()
        End If

    End Sub

    Private Sub RuntimeBlenderZoomButton_MouseUp(sender As Object, e As MouseEventArgs)

        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        EndRuntimeBlenderZoomButtonDrag(TryCast(sender, OMRBlenderViewportFloatingButton))

    End Sub

    ''' <summary>
    ''' Same capture-loss handling as the grid button, for the zoom drag flag.
    ''' </summary>
    Private Sub RuntimeBlenderZoomButton_MouseCaptureChanged(sender As Object, e As EventArgs)

        If Not RuntimeBlenderZoomButtonDragActive Then
            Return
        End If

        Dim zoomButton As OMRBlenderViewportFloatingButton = TryCast(sender, OMRBlenderViewportFloatingButton)

        If zoomButton Is Nothing OrElse Not zoomButton.Capture Then
            RuntimeBlenderZoomButtonDragActive = False
        End If

    End Sub

    Private Sub EndRuntimeBlenderZoomButtonDrag(zoomButton As OMRBlenderViewportFloatingButton)

        RuntimeBlenderZoomButtonDragActive = False

        If zoomButton IsNot Nothing AndAlso Not zoomButton.IsDisposed AndAlso zoomButton.Capture Then
            zoomButton.Capture = False
        End If

    End Sub

    ''' <summary>
    ''' The lit state comes from ActiveBlenderViewportZoomVisualIsActive and is applied to the first
    ''' live Zoom button only.
    ''' </summary>
    Private Sub ApplyRuntimeBlenderZoomButtonActiveVisual()

        Dim activeValue As Boolean = ActiveBlenderViewportZoomVisualIsActive()

        For Each blenderButton As OMRBlenderViewportFloatingButton In RuntimeBlenderViewportButtons
            If blenderButton Is Nothing OrElse blenderButton.IsDisposed Then
                Continue For
            End If

            If blenderButton.IconType <> OMRBlenderViewportButtonIcon.Zoom Then
                Continue For
            End If

            blenderButton.IsActiveVisual = activeValue
            Exit For
        Next

    End Sub


    ''' <summary>
    ''' Re-pins the floating column after a workspace resize and reapplies the full-screen image and
    ''' the hiding of the older button.
    ''' </summary>
    Private Sub PanelWorkspace_BlenderFloatingButtons_Resize(sender As Object, e As EventArgs)

        ApplyRuntimeBlenderViewportButtonsLayout()
        UpdateRuntimeBlenderFullScreenButtonImage()
        HideLegacyWorkspaceFullScreenButton()

    End Sub

    ''' <summary>
    ''' Buttons are laid out in list order from the top: each is 24×24 at X = client width −
    ''' BlenderViewportButtonRightOffset − 24, clamped to 0, with tops at 96, 125, 154 and so on,
    ''' leaving a 5-pixel gap.
    ''' </summary>
    Private Sub ApplyRuntimeBlenderViewportButtonsLayout()

        If PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed OrElse RuntimeBlenderViewportButtons.Count = 0 Then
            Return
        End If

        Dim rightPosition As Integer = Math.Max(0, PanelWorkspace.ClientSize.Width - BlenderViewportButtonRightOffset - 24)
        Dim topPosition As Integer = Math.Max(0, BlenderViewportButtonTopOffset)

        For Each blenderButton As OMRBlenderViewportFloatingButton In RuntimeBlenderViewportButtons
            blenderButton.SetBounds(rightPosition, topPosition, 24, 24)
            ' Raising each button keeps it above the workspace content and the side panel controls
            ' in the same container.
            blenderButton.BringToFront()
            topPosition += 29
        Next

    End Sub

    ''' <summary>
    ''' True when the sheet designer page is the selected workspace tab; the side panel and its tab
    ''' are hidden on that page.
    ''' </summary>
    Private Function IsQuestionPaperActiveForBlenderSidePanel() As Boolean

        Return TabControlWorkspacePages IsNot Nothing AndAlso
               Not TabControlWorkspacePages.IsDisposed AndAlso
               TabPageSheetDesigner IsNot Nothing AndAlso
               TabControlWorkspacePages.SelectedTab Is TabPageSheetDesigner

    End Function

    ''' <summary>
    ''' The installed flag is set before queuing, so a second Shown cannot queue a second install;
    ''' the deferral lets the form finish showing first.
    ''' </summary>
    Private Sub FormOMRDesigner_BlenderSidePanelBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        If RuntimeBlenderSidePanelInstalled Then
            Return
        End If

        RuntimeBlenderSidePanelInstalled = True
        BeginInvoke(CType(AddressOf InstallRuntimeBlenderSidePanel, MethodInvoker))

    End Sub

    ''' <summary>
    ''' Creates the panel, separator and tab only when they are missing or disposed, then wires the
    ''' resize, page-change and close handlers and lays everything out.
    ''' </summary>
    Private Sub InstallRuntimeBlenderSidePanel()

        If IsDisposed OrElse PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then
            Return
        End If

        If RuntimeBlenderSidePanel Is Nothing OrElse RuntimeBlenderSidePanel.IsDisposed Then
            ' The panel starts hidden; ApplyRuntimeBlenderSidePanelLayout decides its visibility
            ' from the expand flag and the selected page.
            RuntimeBlenderSidePanel = New Panel With {
                .Name = "RuntimeBlenderSidePanel",
                .BackColor = Color.FromArgb(47, 47, 47),
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .TabStop = False,
                .Visible = False
            }

            ' A left-docked strip, at least 1 pixel wide after scaling, draws the panel's inner
            ' border and is skipped when the preferred height is measured.
            RuntimeBlenderSideSeparator = New Panel With {
                .Name = "RuntimeBlenderSideSeparator",
                .BackColor = Color.FromArgb(88, 88, 88),
                .Dock = DockStyle.Left,
                .Width = Math.Max(1, ScaleBlenderSideValue(1)),
                .Margin = New Padding(0),
                .TabStop = False
            }

            RuntimeBlenderSidePanel.Controls.Add(RuntimeBlenderSideSeparator)
            PanelWorkspace.Controls.Add(RuntimeBlenderSidePanel)
        End If

        If RuntimeBlenderSideTab Is Nothing OrElse RuntimeBlenderSideTab.IsDisposed Then
            ' The tab starts with the remembered expand state so its arrow matches the panel.
            RuntimeBlenderSideTab = New OMRBlenderSideTabControl() With {
                .Name = "RuntimeBlenderSideTab",
                .TabStop = False,
                .Cursor = Cursors.Hand,
                .Expanded = RuntimeBlenderSidePanelExpanded,
                .AccessibleName = "Toggle side panel"
            }

            AddHandler RuntimeBlenderSideTab.Click, AddressOf RuntimeBlenderSideTab_Click
            PanelWorkspace.Controls.Add(RuntimeBlenderSideTab)
        End If

        ' Removing before adding keeps a repeated install from attaching the same handler twice;
        ' the same pattern is used for the page and close events.
        RemoveHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_BlenderSidePanel_Resize
        AddHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_BlenderSidePanel_Resize

        If TabControlWorkspacePages IsNot Nothing AndAlso Not TabControlWorkspacePages.IsDisposed Then
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf RuntimeBlenderSidePanel_WorkspacePageChanged
            AddHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf RuntimeBlenderSidePanel_WorkspacePageChanged
        End If

        RemoveHandler FormClosed, AddressOf FormOMRDesigner_BlenderSidePanelBridge_FormClosed
        AddHandler FormClosed, AddressOf FormOMRDesigner_BlenderSidePanelBridge_FormClosed

        ApplyRuntimeBlenderSidePanelLayout()

    End Sub

    ''' <summary>
    ''' Each tab click flips the expand state; layout and the outside-click filter follow from
    ''' SetRuntimeBlenderSidePanelExpanded.
    ''' </summary>
    Private Sub RuntimeBlenderSideTab_Click(sender As Object, e As EventArgs)

        SetRuntimeBlenderSidePanelExpanded(Not RuntimeBlenderSidePanelExpanded)

    End Sub

    Private Sub PanelWorkspace_BlenderSidePanel_Resize(sender As Object, e As EventArgs)

        ' Re-pin the workspace-level tab and Blender-style side panel when the editor area changes size.
        ApplyRuntimeBlenderSidePanelLayout()

    End Sub

    ''' <summary>
    ''' A page switch can hide or restore the panel, so the filter is re-evaluated before layout
    ''' runs.
    ''' </summary>
    Private Sub RuntimeBlenderSidePanel_WorkspacePageChanged(sender As Object, e As EventArgs)

        UpdateRuntimeBlenderSidePanelOutsideClickFilter()
        ApplyRuntimeBlenderSidePanelLayout()

    End Sub

    ''' <summary>
    ''' The flag is stored first because the filter update and the layout both read it.
    ''' </summary>
    Private Sub SetRuntimeBlenderSidePanelExpanded(expanded As Boolean)

        RuntimeBlenderSidePanelExpanded = expanded

        If RuntimeBlenderSidePanel IsNot Nothing AndAlso Not RuntimeBlenderSidePanel.IsDisposed Then
            RuntimeBlenderSidePanel.Visible = expanded AndAlso Not IsQuestionPaperActiveForBlenderSidePanel()
        End If

        If RuntimeBlenderSideTab IsNot Nothing AndAlso Not RuntimeBlenderSideTab.IsDisposed Then
            RuntimeBlenderSideTab.Expanded = expanded
        End If

        UpdateRuntimeBlenderSidePanelOutsideClickFilter()

        ApplyRuntimeBlenderSidePanelLayout()

    End Sub

    ''' <summary>
    ''' Does nothing until the panel and tab exist. On the sheet designer page both are hidden;
    ''' otherwise the panel is pinned to the top-right and the tab sits just left of it, or at the
    ''' right edge when collapsed.
    ''' </summary>
    Private Sub ApplyRuntimeBlenderSidePanelLayout()

        If PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed OrElse
           RuntimeBlenderSidePanel Is Nothing OrElse RuntimeBlenderSidePanel.IsDisposed OrElse
           RuntimeBlenderSideTab Is Nothing OrElse RuntimeBlenderSideTab.IsDisposed Then
            Return
        End If

        If IsQuestionPaperActiveForBlenderSidePanel() Then
            RuntimeBlenderSidePanel.Visible = False
            RuntimeBlenderSideTab.Visible = False
            Return
        End If

        RuntimeBlenderSideTab.Visible = True

        If RuntimeBlenderSidePanelExpanded AndAlso Not RuntimeBlenderSidePanel.Visible Then
            RuntimeBlenderSidePanel.Visible = True
        End If

        ' Example at 96 DPI with a 1000×600 workspace: the tab is 11 wide and the panel min(170,
        ' 500, 989) = 170 wide at X 830, and the tab's left edge is 819 when expanded or 989 when
        ' collapsed.
        Dim workspaceWidth As Integer = Math.Max(0, PanelWorkspace.ClientSize.Width)
        Dim workspaceHeight As Integer = Math.Max(0, PanelWorkspace.ClientSize.Height)
        Dim tabWidth As Integer = Math.Max(10, ScaleBlenderSideValue(11))
        Dim tabHeight As Integer = Math.Max(28, ScaleBlenderSideValue(BlenderSideTabLogicalHeight))
        Dim panelWidth As Integer = Math.Max(140, ScaleBlenderSideValue(BlenderSidePanelLogicalWidth))
        Dim maximumPanelWidth As Integer = CInt(workspaceWidth * BlenderSidePanelMaximumWorkspaceRatio)
        Dim availableSidePanelWidth As Integer = Math.Max(0, workspaceWidth - tabWidth)
        ' On a 200-pixel-wide workspace the half-width cap wins, giving a 100-pixel panel.
        Dim targetPanelWidth As Integer = Math.Min(panelWidth, Math.Min(maximumPanelWidth, availableSidePanelWidth))
        ' The panel height follows its content: the preferred height, raised to the scaled minimum
        ' and then capped at the workspace height.
        Dim targetPanelHeight As Integer = Math.Min(workspaceHeight, Math.Max(ScaleBlenderSideValue(BlenderSidePanelMinimumHeightLogical), GetRuntimeBlenderSidePanelPreferredHeight()))

        RuntimeBlenderSidePanel.SetBounds(Math.Max(0, workspaceWidth - targetPanelWidth), 0, targetPanelWidth, targetPanelHeight)
        ' A zero-width result, as on an empty workspace, keeps the panel hidden even when
        ' expanded.
        RuntimeBlenderSidePanel.Visible = RuntimeBlenderSidePanelExpanded AndAlso targetPanelWidth > 0

        Dim targetTabLeft As Integer

        If RuntimeBlenderSidePanelExpanded AndAlso targetPanelWidth > 0 Then
            targetTabLeft = workspaceWidth - targetPanelWidth - tabWidth
        Else
            targetTabLeft = workspaceWidth - tabWidth
        End If

        Dim tabTop As Integer = Math.Max(0, workspaceHeight - tabHeight)
        ' The tab sits 40 scaled pixels from the top, but moves up when the workspace is too short
        ' to fit its full height below that.
        Dim targetTabTop As Integer = Math.Max(0, Math.Min(tabTop, ScaleBlenderSideValue(40)))
        RuntimeBlenderSideTab.SetBounds(Math.Max(0, targetTabLeft), targetTabTop, tabWidth, Math.Min(tabHeight, workspaceHeight))
        RuntimeBlenderSideTab.Expanded = RuntimeBlenderSidePanelExpanded
        ' The tab is raised after the panel so it stays on top where the two meet.
        RuntimeBlenderSidePanel.BringToFront()
        RuntimeBlenderSideTab.BringToFront()

    End Sub

    ''' <summary>
    ''' Returns the lowest bottom edge, plus bottom margin, among visible children other than the
    ''' separator, adds 18 scaled pixels of padding and never returns less than the scaled minimum;
    ''' an empty panel gives that minimum.
    ''' </summary>
    Private Function GetRuntimeBlenderSidePanelPreferredHeight() As Integer

        Dim minimumPanelHeight As Integer = ScaleBlenderSideValue(BlenderSidePanelMinimumHeightLogical)

        If RuntimeBlenderSidePanel Is Nothing OrElse RuntimeBlenderSidePanel.IsDisposed Then
            Return minimumPanelHeight
        End If

        Dim preferredHeight As Integer = 0

        For Each child As Control In RuntimeBlenderSidePanel.Controls
            If child Is Nothing OrElse child.IsDisposed OrElse Not child.Visible OrElse child Is RuntimeBlenderSideSeparator Then
                Continue For
            End If

            Dim childBottom As Integer = child.Bottom + child.Margin.Bottom
            preferredHeight = Math.Max(preferredHeight, childBottom)
        Next

        preferredHeight += ScaleBlenderSideValue(18)

        Return Math.Max(minimumPanelHeight, preferredHeight)

    End Function

    ''' <summary>
    ''' While the panel is expanded and off the sheet designer page, one filter instance is created
    ''' lazily and registered application-wide; otherwise it is unregistered.
    ''' </summary>
    Private Sub UpdateRuntimeBlenderSidePanelOutsideClickFilter()

        If RuntimeBlenderSidePanelExpanded AndAlso Not IsQuestionPaperActiveForBlenderSidePanel() Then
            If RuntimeBlenderSidePanelOutsideClickFilter Is Nothing Then
                RuntimeBlenderSidePanelOutsideClickFilter = New OMRBlenderSidePanelOutsideClickMessageFilter(AddressOf ShouldCollapseRuntimeBlenderSidePanelForMessage, AddressOf QueueRuntimeBlenderSidePanelOutsideCollapse)
            End If

            ' Removing first keeps repeated updates from registering the same filter more than
            ' once.
            Application.RemoveMessageFilter(RuntimeBlenderSidePanelOutsideClickFilter)
            Application.AddMessageFilter(RuntimeBlenderSidePanelOutsideClickFilter)
            Return
        End If

        RemoveRuntimeBlenderSidePanelOutsideClickFilter()

    End Sub

    ''' <summary>
    ''' Unregisters the filter while keeping the instance, so a later expand reuses it.
    ''' </summary>
    Private Sub RemoveRuntimeBlenderSidePanelOutsideClickFilter()

        If RuntimeBlenderSidePanelOutsideClickFilter Is Nothing Then
            Return
        End If

        Application.RemoveMessageFilter(RuntimeBlenderSidePanelOutsideClickFilter)

    End Sub

    ''' <summary>
    ''' Decides from the current cursor position, not from data in the message. A collapse is wanted
    ''' only for a point inside this form's client area that is outside both the panel and the tab,
    ''' and only while no combo box in the panel is dropped down.
    ''' </summary>
    Private Function ShouldCollapseRuntimeBlenderSidePanelForMessage(messageValue As Message) As Boolean

        If Not RuntimeBlenderSidePanelExpanded OrElse RuntimeBlenderSidePanel Is Nothing OrElse RuntimeBlenderSidePanel.IsDisposed OrElse RuntimeBlenderSideTab Is Nothing OrElse RuntimeBlenderSideTab.IsDisposed Then
            Return False
        End If

        ' A dropped-down list can extend beyond the panel's bounds, so clicks on it would
        ' otherwise collapse the panel mid-selection.
        If RuntimeBlenderSidePanelContainsOpenComboBox(RuntimeBlenderSidePanel) Then
            Return False
        End If

        Dim mousePoint As Point = Control.MousePosition
        Dim panelBounds As Rectangle = RuntimeBlenderSidePanel.RectangleToScreen(RuntimeBlenderSidePanel.ClientRectangle)

        If panelBounds.Contains(mousePoint) Then
            Return False
        End If

        Dim tabBounds As Rectangle = RuntimeBlenderSideTab.RectangleToScreen(RuntimeBlenderSideTab.ClientRectangle)

        If tabBounds.Contains(mousePoint) Then
            Return False
        End If

        ' Points in other windows, or in this form's title bar and borders, never collapse the
        ' panel.
        Return RectangleToScreen(ClientRectangle).Contains(mousePoint)

    End Function

    ''' <summary>
    ''' Searches depth-first through all descendants and stops at the first ComboBox whose list is
    ''' open.
    ''' </summary>
    Private Shared Function RuntimeBlenderSidePanelContainsOpenComboBox(parentControl As Control) As Boolean

        If parentControl Is Nothing OrElse parentControl.IsDisposed Then
            Return False
        End If

        For Each childControl As Control In parentControl.Controls
            Dim comboSelect As ComboBox = TryCast(childControl, ComboBox)

            If comboSelect IsNot Nothing AndAlso comboSelect.DroppedDown Then
                Return True
            End If

            If childControl.HasChildren AndAlso RuntimeBlenderSidePanelContainsOpenComboBox(childControl) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' The collapse is deferred so the click that triggered it finishes delivery before the panel's
    ''' layout changes; the queued flag stops repeated messages from queuing more collapses.
    ''' </summary>
    Private Sub QueueRuntimeBlenderSidePanelOutsideCollapse()

        If RuntimeBlenderSidePanelOutsideCloseQueued OrElse IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        RuntimeBlenderSidePanelOutsideCloseQueued = True

        Try
            BeginInvoke(New MethodInvoker(Sub()

                                              ' Clearing the flag first lets a later outside click
                                              ' queue a new collapse.
                                              RuntimeBlenderSidePanelOutsideCloseQueued = False

                                              ' The panel may already have been collapsed by a tab
                                              ' click in the meantime, so the state is checked
                                              ' again.
                                              If RuntimeBlenderSidePanelExpanded Then
                                                  SetRuntimeBlenderSidePanelExpanded(False)
                                              End If

                                          End Sub))
        Catch ex As ObjectDisposedException
            ' If posting fails, the flag is cleared so a later attempt is not blocked forever.
            RuntimeBlenderSidePanelOutsideCloseQueued = False
        Catch ex As InvalidOperationException
            RuntimeBlenderSidePanelOutsideCloseQueued = False
        End Try

    End Sub

    ''' <summary>
    ''' Message filters are application-wide and outlive the form, so the filter is unregistered on
    ''' close, along with the page-change handler.
    ''' </summary>
    Private Sub FormOMRDesigner_BlenderSidePanelBridge_FormClosed(sender As Object, e As FormClosedEventArgs)

        RemoveRuntimeBlenderSidePanelOutsideClickFilter()

        If TabControlWorkspacePages IsNot Nothing AndAlso Not TabControlWorkspacePages.IsDisposed Then
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf RuntimeBlenderSidePanel_WorkspacePageChanged
        End If

    End Sub

    ''' <summary>
    ''' Scales a 96-DPI value by the form's DPI, treating anything below 96 as 96: at 144 DPI, 170
    ''' becomes 255; at 120 DPI, 11 × 1.25 = 13.75 is rounded by CInt to 14.
    ''' </summary>
    Private Function ScaleBlenderSideValue(logicalValue As Integer) As Integer

        Dim dpi As Integer = Math.Max(96, DeviceDpiOf(Me))

        Return CInt(logicalValue * dpi / 96.0R)

    End Function

    ''' <summary>
    ''' Exposes the side panel as a container other code can fill; it is Nothing until the deferred
    ''' install has run.
    ''' </summary>
    Friend ReadOnly Property BlenderSidePanelContentHost As Panel
        Get
            Return RuntimeBlenderSidePanel
        End Get
    End Property

    ''' <summary>
    ''' Installs the command filter at once and defers button binding to a later message-loop turn;
    ''' both catches cover a form torn down while this runs.
    ''' </summary>
    Private Sub FormOMRDesigner_BubbleHighlighterBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try
            InstallBubbleHighlighterCommandFilter()
            BeginInvoke(New Action(AddressOf StartBubbleHighlighterButtonBinding))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try

    End Sub

    ''' <summary>
    ''' Tries to bind immediately; on failure, a 150 ms UI-thread timer retries the binding, with
    ''' the attempt counter reset so each start gets its full allowance.
    ''' </summary>
    Private Sub StartBubbleHighlighterButtonBinding()

        If IsDisposed Then
            Return
        End If

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.InitializeBubbleHighlighterSupport()
        End If

        If BubbleHighlighterButtonBound OrElse TryBindBubbleHighlighterButton() Then
            Return
        End If

        BubbleHighlighterBindAttempts = 0

        If BubbleHighlighterBindTimer Is Nothing Then
            ' The timer is created once and reused across starts until
            ' StopBubbleHighlighterBindTimer disposes it.
            BubbleHighlighterBindTimer = New Timer() With {.Interval = 150}
            AddHandler BubbleHighlighterBindTimer.Tick, AddressOf BubbleHighlighterBindTimer_Tick
        End If

        BubbleHighlighterBindTimer.Start()

    End Sub

    Private Sub BubbleHighlighterBindTimer_Tick(sender As Object, e As EventArgs)

        BubbleHighlighterBindAttempts += 1

        ' Stops on success or after the 60th tick, roughly nine seconds of retries.
        If TryBindBubbleHighlighterButton() OrElse BubbleHighlighterBindAttempts >= 60 Then
            StopBubbleHighlighterBindTimer()
        End If

    End Sub

    ''' <summary>
    ''' Unhooks, disposes and clears the timer, so a later binding start builds a fresh one.
    ''' </summary>
    Private Sub StopBubbleHighlighterBindTimer()

        If BubbleHighlighterBindTimer Is Nothing Then
            Return
        End If

        BubbleHighlighterBindTimer.Stop()
        RemoveHandler BubbleHighlighterBindTimer.Tick, AddressOf BubbleHighlighterBindTimer_Tick
        BubbleHighlighterBindTimer.Dispose()
        BubbleHighlighterBindTimer = Nothing

    End Sub

End Class
