' Lets the user drag thin label handles to resize the designer's left and right side panels, and
' runs the form's startup, shown and closing sequence. A drag starts in MouseDown, which records
' the target panel, the handle, the cursor's screen X and the starting width in shared fields.
' MouseMove recomputes the width from the cursor movement and clamps it to client-width ratios and
' a reserved workspace width. MouseUp, lost capture or a released button all end in
' FinishSidePanelResize, which clears that state and saves settings. At startup, painting is held
' off, Shown queues the layout restore and subscription renewal with BeginInvoke, and the restore
' queues an Application.Idle handler that runs a last layout pass and lets painting resume.
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Raw Win32 SendMessage, used only by the startup redraw methods to turn window painting off
    ''' and back on around the first layout passes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function OMR_SendWindowMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    Private OMRLIST_SplitContainerRight As SplitContainer
    Private RuntimePanelLeftToolboxHost As Panel
    Private RuntimeLeftWorkspaceResizeHandle As Label
    Private RuntimeRightWorkspaceResizeHandle As Label
    Private IsWorkspaceFullScreen As Boolean
    ''' <summary>
    ''' None means no drag is in progress; the mouse handlers and FinishSidePanelResize all test
    ''' this value first.
    ''' </summary>
    Private ActiveSidePanelResizeTarget As SidePanelResizeTarget
    ''' <summary>
    ''' The handle that took mouse capture at drag start; MouseCaptureChanged reacts only to this
    ''' control, so capture changes on the other handle are ignored.
    ''' </summary>
    Private ActiveSidePanelResizeHandle As Label
    ''' <summary>
    ''' Screen coordinates are used rather than handle-relative ones, so the delta stays correct
    ''' while the handle itself moves with the panel edge.
    ''' </summary>
    Private SidePanelResizeStartScreenX As Integer
    Private SidePanelResizeStartWidth As Integer
    ''' <summary>
    ''' Set once by the Shown handler so that a second Shown event cannot queue the layout restore
    ''' again.
    ''' </summary>
    Private IsInitialLayoutRestoreQueued As Boolean
    ''' <summary>
    ''' Fractions of the form's client width. The left panel's upper ratio and the right panel's
    ''' lower ratio are written inline as 0.1 in the width methods.
    ''' </summary>
    Private Const LeftPanelMinimumWidthRatio As Double = 0.06
    Private Const RightPanelMaximumWidthRatio As Double = 0.25

    ''' <summary>
    ''' Moves the left toolbox from wherever it sits under PanelLeft into the runtime host panel,
    ''' then docks it to fill. Does nothing if either panel or the toolbox is missing, so it can be
    ''' called again on each layout pass.
    ''' </summary>
    Private Sub AttachOMRLeftToolboxToHost()
        If PanelLeft Is Nothing OrElse RuntimePanelLeftToolboxHost Is Nothing Then
            Exit Sub
        End If

        Dim toolbox As UC_OMRLeftToolbox = FindOMRLeftToolboxControl(PanelLeft)
        If toolbox Is Nothing Then
            Exit Sub
        End If

        ' The control is removed from its old parent before it is added, so it has only one parent
        ' at a time; if it is already in the host, the re-parenting is skipped.
        If Not ReferenceEquals(toolbox.Parent, RuntimePanelLeftToolboxHost) Then
            If toolbox.Parent IsNot Nothing Then
                toolbox.Parent.Controls.Remove(toolbox)
            End If
            RuntimePanelLeftToolboxHost.Controls.Add(toolbox)
        End If
        toolbox.Dock = DockStyle.Fill
        toolbox.Margin = New Padding(0)
        toolbox.BringToFront()
        ' Bringing the toolbox to front would otherwise cover the left drag handle, so the handle
        ' is raised again afterwards.
        If RuntimeLeftWorkspaceResizeHandle IsNot Nothing Then
            RuntimeLeftWorkspaceResizeHandle.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search in child order that returns the first toolbox it finds, checking a child
    ''' before descending into it. Returns Nothing for a null root or when no match exists.
    ''' </summary>
    Private Function FindOMRLeftToolboxControl(ByVal rootControl As Control) As UC_OMRLeftToolbox
        If rootControl Is Nothing Then
            Return Nothing
        End If

        Dim childControl As Control
        For Each childControl In rootControl.Controls
            Dim toolbox As UC_OMRLeftToolbox = TryCast(childControl, UC_OMRLeftToolbox)
            If toolbox IsNot Nothing Then
                Return toolbox
            End If
            If childControl.HasChildren Then
                toolbox = FindOMRLeftToolboxControl(childControl)
                If toolbox IsNot Nothing Then
                    Return toolbox
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Every handler is removed before it is added, so calling this more than once leaves each
    ''' event with exactly one subscription rather than firing twice per mouse action.
    ''' </summary>
    Private Sub ConfigureSideWorkspaceResizeHandles()
        If RuntimeLeftWorkspaceResizeHandle IsNot Nothing Then
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseEnter, AddressOf SideWorkspaceResizeHandle_MouseEnter
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseLeave, AddressOf SideWorkspaceResizeHandle_MouseLeave
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseDown, AddressOf SideWorkspaceResizeHandle_MouseDown
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseMove, AddressOf SideWorkspaceResizeHandle_MouseMove
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseUp, AddressOf SideWorkspaceResizeHandle_MouseUp
            RemoveHandler RuntimeLeftWorkspaceResizeHandle.MouseCaptureChanged, AddressOf SideWorkspaceResizeHandle_MouseCaptureChanged
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseEnter, AddressOf SideWorkspaceResizeHandle_MouseEnter
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseLeave, AddressOf SideWorkspaceResizeHandle_MouseLeave
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseDown, AddressOf SideWorkspaceResizeHandle_MouseDown
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseMove, AddressOf SideWorkspaceResizeHandle_MouseMove
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseUp, AddressOf SideWorkspaceResizeHandle_MouseUp
            AddHandler RuntimeLeftWorkspaceResizeHandle.MouseCaptureChanged, AddressOf SideWorkspaceResizeHandle_MouseCaptureChanged
            ApplyHorizontalResizeCursor(RuntimeLeftWorkspaceResizeHandle)
        End If

        If RuntimeRightWorkspaceResizeHandle IsNot Nothing Then
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseEnter, AddressOf SideWorkspaceResizeHandle_MouseEnter
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseLeave, AddressOf SideWorkspaceResizeHandle_MouseLeave
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseDown, AddressOf SideWorkspaceResizeHandle_MouseDown
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseMove, AddressOf SideWorkspaceResizeHandle_MouseMove
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseUp, AddressOf SideWorkspaceResizeHandle_MouseUp
            RemoveHandler RuntimeRightWorkspaceResizeHandle.MouseCaptureChanged, AddressOf SideWorkspaceResizeHandle_MouseCaptureChanged
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseEnter, AddressOf SideWorkspaceResizeHandle_MouseEnter
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseLeave, AddressOf SideWorkspaceResizeHandle_MouseLeave
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseDown, AddressOf SideWorkspaceResizeHandle_MouseDown
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseMove, AddressOf SideWorkspaceResizeHandle_MouseMove
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseUp, AddressOf SideWorkspaceResizeHandle_MouseUp
            AddHandler RuntimeRightWorkspaceResizeHandle.MouseCaptureChanged, AddressOf SideWorkspaceResizeHandle_MouseCaptureChanged
            ApplyHorizontalResizeCursor(RuntimeRightWorkspaceResizeHandle)
        End If
    End Sub

    ''' <summary>
    ''' Maps an event sender to the panel it resizes. Containment is tested before identity with the
    ''' handle fields, so a handle placed inside PanelLeft or PanelRight is resolved by its
    ''' container. Because PanelLeft is tested first, a control inside both panels would count as
    ''' left.
    ''' </summary>
    Private Function GetSidePanelResizeTarget(ByVal sourceControl As Object) As SidePanelResizeTarget
        Dim sourceAsControl As Control = TryCast(sourceControl, Control)
        If sourceAsControl Is Nothing Then
            Return SidePanelResizeTarget.None
        End If

        If IsControlInsideContainer(sourceAsControl, PanelLeft) Then
            Return SidePanelResizeTarget.LeftPanel
        End If

        If IsControlInsideContainer(sourceAsControl, PanelRight) Then
            Return SidePanelResizeTarget.RightPanel
        End If

        If sourceControl Is RuntimeLeftWorkspaceResizeHandle Then
            Return SidePanelResizeTarget.LeftPanel
        End If

        If sourceControl Is RuntimeRightWorkspaceResizeHandle Then
            Return SidePanelResizeTarget.RightPanel
        End If

        Return SidePanelResizeTarget.None
    End Function

    ''' <summary>
    ''' Walks up the Parent chain from the child, counting the container itself as a match. It ends
    ''' when it reaches a control with no parent.
    ''' </summary>
    Private Function IsControlInsideContainer(ByVal childControl As Control, ByVal containerControl As Control) As Boolean
        If childControl Is Nothing OrElse containerControl Is Nothing Then
            Return False
        End If

        Dim currentControl As Control = childControl
        While currentControl IsNot Nothing
            If ReferenceEquals(currentControl, containerControl) Then
                Return True
            End If
            currentControl = currentControl.Parent
        End While

        Return False
    End Function

    Private Function GetSidePanelFromResizeTarget(ByVal resizeTarget As SidePanelResizeTarget) As Panel
        Select Case resizeTarget
            Case SidePanelResizeTarget.LeftPanel
                Return PanelLeft
            Case SidePanelResizeTarget.RightPanel
                Return PanelRight
            Case Else
                Return Nothing
        End Select
    End Function

    Private Function GetSideResizeHandleFromTarget(ByVal resizeTarget As SidePanelResizeTarget) As Label
        Select Case resizeTarget
            Case SidePanelResizeTarget.LeftPanel
                Return RuntimeLeftWorkspaceResizeHandle
            Case SidePanelResizeTarget.RightPanel
                Return RuntimeRightWorkspaceResizeHandle
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub SideWorkspaceResizeHandle_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        ApplyHorizontalResizeCursor(TryCast(sender, Control))
    End Sub

    Private Sub SideWorkspaceResizeHandle_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If ActiveSidePanelResizeTarget <> SidePanelResizeTarget.None Then
            Exit Sub
        End If
        Dim senderControl As Control = TryCast(sender, Control)
        If senderControl IsNot Nothing Then
            ApplyHorizontalResizeCursor(senderControl)
        End If
    End Sub

    ''' <summary>
    ''' Only a left-button press outside full-screen mode starts a drag. Non-control senders and
    ''' controls outside both panels yield None and are ignored.
    ''' </summary>
    Private Sub SideWorkspaceResizeHandle_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> System.Windows.Forms.MouseButtons.Left OrElse IsWorkspaceFullScreen Then
            Exit Sub
        End If

        Dim resizeTarget As SidePanelResizeTarget = GetSidePanelResizeTarget(sender)
        If resizeTarget = SidePanelResizeTarget.None Then
            Exit Sub
        End If

        Dim sidePanel As Panel = GetSidePanelFromResizeTarget(resizeTarget)
        If sidePanel Is Nothing Then
            Exit Sub
        End If

        ' The start width and the cursor X are captured together; every later MouseMove measures
        ' from this pair instead of adding up small steps.
        ActiveSidePanelResizeTarget = resizeTarget
        ActiveSidePanelResizeHandle = TryCast(sender, Label)
        SidePanelResizeStartScreenX = Cursor.Position.X
        SidePanelResizeStartWidth = sidePanel.Width

        Dim senderControl As Control = TryCast(sender, Control)
        If senderControl IsNot Nothing Then
            ' Capture keeps MouseMove and MouseUp coming to the handle even when the cursor leaves
            ' its narrow bounds during the drag.
            senderControl.Capture = True
            ApplyHorizontalResizeCursor(senderControl)
        End If
    End Sub

    ''' <summary>
    ''' Applies the width change for an active drag. Control.MouseButtons reads the live button
    ''' state, so a drag whose MouseUp was missed ends on the next move.
    ''' </summary>
    Private Sub SideWorkspaceResizeHandle_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If ActiveSidePanelResizeTarget = SidePanelResizeTarget.None Then
            Exit Sub
        End If

        If (Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) <> System.Windows.Forms.MouseButtons.Left Then
            FinishSidePanelResize()
            Exit Sub
        End If

        Dim sidePanel As Panel = GetSidePanelFromResizeTarget(ActiveSidePanelResizeTarget)
        If sidePanel Is Nothing Then
            FinishSidePanelResize()
            Exit Sub
        End If

        Dim screenDeltaX As Integer = Cursor.Position.X - SidePanelResizeStartScreenX
        Dim proposedWidth As Integer
        ' A rightward move widens the left panel but narrows the right one. For example, with a
        ' start width of 150 and a 30-pixel move to the right, the left panel becomes 180 and the
        ' right panel 120, before clamping.
        If ActiveSidePanelResizeTarget = SidePanelResizeTarget.LeftPanel Then
            proposedWidth = SidePanelResizeStartWidth + screenDeltaX
        Else
            proposedWidth = SidePanelResizeStartWidth - screenDeltaX
        End If

        Dim minimumWidth As Integer = GetMinimumAllowedSidePanelWidth(sidePanel)
        Dim maximumWidth As Integer = GetMaximumAllowedSidePanelWidth(ActiveSidePanelResizeTarget)
        Dim newWidth As Integer = ClampInteger(proposedWidth, minimumWidth, maximumWidth)

        ' Skipping unchanged widths avoids a full layout pass on every move once the width is
        ' pinned at a limit.
        If sidePanel.Width = newWidth Then
            Exit Sub
        End If

        sidePanel.Width = newWidth
        ' Layout runs before the tab clipping and image placement so that both read the workspace
        ' bounds after the resize.
        PerformLayout()
        ApplyWorkspaceTabClippingLayout()
        PositionFloatingWorkspaceImage()
    End Sub

    Private Sub SideWorkspaceResizeHandle_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button <> System.Windows.Forms.MouseButtons.Left Then
            Exit Sub
        End If
        FinishSidePanelResize()
    End Sub

    ''' <summary>
    ''' Ends the drag when the active handle loses capture without a MouseUp, for example when
    ''' another window takes the mouse.
    ''' </summary>
    Private Sub SideWorkspaceResizeHandle_MouseCaptureChanged(ByVal sender As Object, ByVal e As EventArgs)
        If ActiveSidePanelResizeTarget = SidePanelResizeTarget.None Then
            Exit Sub
        End If
        If Not Object.ReferenceEquals(sender, ActiveSidePanelResizeHandle) Then
            Exit Sub
        End If

        Dim senderControl As Control = TryCast(sender, Control)
        If senderControl Is Nothing OrElse Not senderControl.Capture Then
            FinishSidePanelResize()
        End If
    End Sub

    ''' <summary>
    ''' Clears the drag state before releasing capture. Setting Capture to False raises
    ''' MouseCaptureChanged, which then sees None and returns at once instead of calling back into
    ''' this method. Settings are saved at the end of each drag.
    ''' </summary>
    Private Sub FinishSidePanelResize()
        If ActiveSidePanelResizeTarget = SidePanelResizeTarget.None Then
            Exit Sub
        End If

        Dim previousResizeHandle As Label = ActiveSidePanelResizeHandle
        ActiveSidePanelResizeTarget = SidePanelResizeTarget.None
        ActiveSidePanelResizeHandle = Nothing

        If previousResizeHandle IsNot Nothing AndAlso previousResizeHandle.Capture Then
            previousResizeHandle.Capture = False
        End If
        ' Both handles are released as well, in case capture sits on a handle other than the
        ' recorded one.
        If RuntimeLeftWorkspaceResizeHandle IsNot Nothing AndAlso RuntimeLeftWorkspaceResizeHandle.Capture Then
            RuntimeLeftWorkspaceResizeHandle.Capture = False
        End If
        If RuntimeRightWorkspaceResizeHandle IsNot Nothing AndAlso RuntimeRightWorkspaceResizeHandle.Capture Then
            RuntimeRightWorkspaceResizeHandle.Capture = False
        End If

        UpdateSideResizeHandleCursorAfterDragging(previousResizeHandle)
        SaveProgramSettings()
        PositionFloatingWorkspaceImage()
    End Sub

    Private Sub UpdateSideResizeHandleCursorAfterDragging(ByVal resizeHandle As Label)
        If resizeHandle Is Nothing Then
            Exit Sub
        End If

        Dim handleClientCursor As Point = resizeHandle.PointToClient(Cursor.Position)
        If resizeHandle.ClientRectangle.Contains(handleClientCursor) Then
            ApplyHorizontalResizeCursor(resizeHandle)
            Exit Sub
        End If

        ApplyHorizontalResizeCursor(resizeHandle)
    End Sub

    ''' <summary>
    ''' Lower width bound for a side panel: the larger of the ratio floor and the panel's own
    ''' MinimumSize, where MinimumSize is capped at the ratio ceiling. With a 1000-pixel client
    ''' width and a left MinimumSize of 150, the floor is 60 and the cap is 100, so the result is
    ''' 100. Panels other than the two side panels fall back to MinimumSize, with at least 1.
    ''' </summary>
    Private Function GetMinimumAllowedSidePanelWidth(ByVal sidePanel As Panel) As Integer
        ' At least 1, so a zero-width client area still gives non-negative bounds.
        Dim clientWidth As Integer = Math.Max(1, ClientSize.Width)
        Dim minimumRatio As Double
        Dim maximumRatio As Double

        If sidePanel Is PanelLeft Then
            minimumRatio = LeftPanelMinimumWidthRatio
            maximumRatio = 0.1
        ElseIf sidePanel Is PanelRight Then
            minimumRatio = 0.1
            maximumRatio = RightPanelMaximumWidthRatio
        Else
            Return Math.Max(1, sidePanel.MinimumSize.Width)
        End If

        Dim minimumAllowedWidth As Integer = CInt(clientWidth * minimumRatio)
        Dim maximumSidePanelWidth As Integer = CInt(clientWidth * maximumRatio)
        Dim normalizedMinimumWidth As Integer = Math.Min(Math.Max(0, sidePanel.MinimumSize.Width), maximumSidePanelWidth)
        Return Math.Max(minimumAllowedWidth, normalizedMinimumWidth)
    End Function

    ''' <summary>
    ''' Upper width bound: the ratio ceiling, reduced so that the workspace keeps at least 260
    ''' pixels or its MinimumSize. With a 1000-pixel client, a right panel of 200 and a workspace of
    ''' 300, the ceiling is 250 but 200+300-260 gives 240, so 240 is returned. It is never below the
    ''' minimum bound.
    ''' </summary>
    Private Function GetMaximumAllowedSidePanelWidth(ByVal resizeTarget As SidePanelResizeTarget) As Integer
        Dim sidePanel As Panel = GetSidePanelFromResizeTarget(resizeTarget)
        If sidePanel Is Nothing Then
            Return 1
        End If

        Dim clientWidth As Integer = Math.Max(1, ClientSize.Width)
        Dim maximumRatio As Double

        Select Case resizeTarget
            Case SidePanelResizeTarget.LeftPanel
                maximumRatio = 0.1
            Case SidePanelResizeTarget.RightPanel
                maximumRatio = RightPanelMaximumWidthRatio
            Case Else
                Return GetMinimumAllowedSidePanelWidth(sidePanel)
        End Select

        Dim maximumAllowedWidth As Integer = CInt(clientWidth * maximumRatio)
        Dim minimumAllowedWidth As Integer = GetMinimumAllowedSidePanelWidth(sidePanel)
        Dim reservedWorkspaceWidth As Integer = Math.Max(260, PanelWorkspace.MinimumSize.Width)
        ' The current panel width plus the workspace width is the space the two share, so this is
        ' how wide the panel may grow while leaving the reserved width to the workspace.
        Dim maximumByWorkspace As Integer = sidePanel.Width + PanelWorkspace.Width - reservedWorkspaceWidth
        Dim newWidth As Integer = Math.Min(maximumAllowedWidth, maximumByWorkspace)

        Return Math.Max(minimumAllowedWidth, newWidth)
    End Function

    ''' <summary>
    ''' Clamps both side panels to their limits, for example after the window size changes. The left
    ''' panel is fixed and laid out first, so the right panel's workspace-based ceiling reads the
    ''' updated workspace width.
    ''' </summary>
    Private Sub EnforceSidePanelPercentageLimits()
        If IsWorkspaceFullScreen OrElse PanelLeft Is Nothing OrElse PanelRight Is Nothing OrElse PanelWorkspace Is Nothing Then
            Exit Sub
        End If

        Dim currentLeftPanelWidth As Integer = ClampInteger(PanelLeft.Width,
                                                            GetMinimumAllowedSidePanelWidth(PanelLeft),
                                                            GetMaximumAllowedSidePanelWidth(SidePanelResizeTarget.LeftPanel))
        If PanelLeft.Width <> currentLeftPanelWidth Then
            PanelLeft.Width = currentLeftPanelWidth
            PerformLayout()
        End If

        Dim currentRightPanelWidth As Integer = ClampInteger(PanelRight.Width,
                                                             GetMinimumAllowedSidePanelWidth(PanelRight),
                                                             GetMaximumAllowedSidePanelWidth(SidePanelResizeTarget.RightPanel))
        If PanelRight.Width <> currentRightPanelWidth Then
            PanelRight.Width = currentRightPanelWidth
            PerformLayout()
        End If

        ApplyWorkspaceTabClippingLayout()
        PositionFloatingWorkspaceImage()
    End Sub

    ''' <summary>
    ''' If the bounds cross, the maximum is raised to the minimum, so the minimum wins. With value
    ''' 50, minimum 100 and maximum 80, the result is 100.
    ''' </summary>
    Private Function ClampInteger(ByVal value As Integer, ByVal minimumValue As Integer, ByVal maximumValue As Integer) As Integer
        Dim safeMaximumValue As Integer = Math.Max(minimumValue, maximumValue)
        Return Math.Max(minimumValue, Math.Min(safeMaximumValue, value))
    End Function

    ''' <summary>
    ''' The layout-pass flag is set even when no handle exists yet, so Resize work is held back from
    ''' the start. The redraw message is sent only once and only to a live handle;
    ''' EndStartupRedrawSuppression sends the paired message.
    ''' </summary>
    Private Sub BeginStartupRedrawSuppression()
        IsStartupLayoutPassActive = True

        If IsStartupRedrawSuppressed OrElse IsDisposed OrElse Not IsHandleCreated Then
            Exit Sub
        End If

        OMR_SendWindowMessage(Handle, 11, IntPtr.Zero, IntPtr.Zero)
        IsStartupRedrawSuppressed = True
    End Sub

    ''' <summary>
    ''' Application.Idle fires only after the message queue has drained, so work queued with
    ''' BeginInvoke runs before the release. The flag stops a second subscription.
    ''' </summary>
    Private Sub QueueStartupRedrawRelease()
        ' Keep the startup layout hidden through all Shown and post-Shown work.
        If IsStartupRedrawReleaseQueued OrElse IsDisposed Then
            Exit Sub
        End If

        IsStartupRedrawReleaseQueued = True
        AddHandler System.Windows.Forms.Application.Idle, AddressOf FormOMRDesigner_StartupIdleFinalize
    End Sub

    ''' <summary>
    ''' Unsubscribes first so that this runs only once. The outer Finally clears the layout flag and
    ''' restores painting even if a layout step throws, so the window is never left unable to paint.
    ''' </summary>
    Private Sub FormOMRDesigner_StartupIdleFinalize(sender As Object, e As EventArgs)
        RemoveHandler System.Windows.Forms.Application.Idle, AddressOf FormOMRDesigner_StartupIdleFinalize
        IsStartupRedrawReleaseQueued = False

        If IsDisposed Then
            IsStartupLayoutPassActive = False
            Exit Sub
        End If

        Try
            ' Layout is suspended while the inspector, toolbox and workspace image are adjusted,
            ' then resumed with one forced pass.
            SuspendLayout()
            Try
                PerformLayout()
                If OMRLIST_SplitContainerRight IsNot Nothing AndAlso Not OMRLIST_SplitContainerRight.IsDisposed Then
                    OMRLIST_NormalizeRightInspectorLayout()
                End If
                AttachOMRLeftToolboxToHost()
                ApplyWorkspaceTabClippingLayout()
                PositionFloatingWorkspaceImage()
                If ImageButtonToggleWorkspaceFullScreen IsNot Nothing Then
                    ImageButtonToggleWorkspaceFullScreen.BringToFront()
                End If
            Finally
                ResumeLayout(True)
            End Try
        Finally
            IsStartupLayoutPassActive = False
            EndStartupRedrawSuppression(True)
            HideLegacyWorkspaceFullScreenButton()
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless painting was actually turned off. The flag is cleared in Finally, so a
    ''' later call will not send the message a second time.
    ''' </summary>
    Private Sub EndStartupRedrawSuppression(Optional ByVal refreshWindow As Boolean = True)
        If IsStartupRedrawSuppressed Then
            Try
                ' Re-enable painting and show the finalized startup layout.
                If Not IsDisposed AndAlso IsHandleCreated Then
                    OMR_SendWindowMessage(Handle, 11, New IntPtr(1), IntPtr.Zero)
                    If refreshWindow Then
                        ' Invalidate(True) marks child controls as well, and Update paints at once
                        ' so the final layout appears in one step.
                        Invalidate(True)
                        Update()
                    End If
                End If
            Finally
                IsStartupRedrawSuppressed = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs through BeginInvoke after Shown returns, when the handle exists and the first sizing is
    ''' done. The resize reference is captured before the saved settings are applied.
    ''' </summary>
    Private Sub RestoreInitialLayoutAfterShown()
        If IsDisposed OrElse Not IsHandleCreated Then
            Exit Sub
        End If

        Try
            CaptureInitialResizeReference()
            RestoreProgramSettings()
            If OMRLIST_SplitContainerRight IsNot Nothing AndAlso Not OMRLIST_SplitContainerRight.IsDisposed Then
                OMRLIST_NormalizeRightInspectorLayout()
            End If
            AttachOMRLeftToolboxToHost()
            ApplyWorkspaceTabClippingLayout()
            PositionFloatingWorkspaceImage()
            If ImageButtonToggleWorkspaceFullScreen IsNot Nothing Then
                ImageButtonToggleWorkspaceFullScreen.BringToFront()
            End If
            ApplyMainWindowLanguage()
        Finally
            ' Queued in Finally so that painting still comes back if restoring settings or layout
            ' throws.
            QueueStartupRedrawRelease()
        End Try
    End Sub

    ''' <summary>
    ''' Both calls are posted to the message queue rather than run inside Shown, so they execute in
    ''' order after the event completes.
    ''' </summary>
    Private Sub FormOMRDesigner_Shown(sender As Object, e As EventArgs)
        If IsInitialLayoutRestoreQueued OrElse IsInitialLayoutRestored Then
            Exit Sub
        End If

        IsInitialLayoutRestoreQueued = True
        BeginInvoke(DirectCast(AddressOf RestoreInitialLayoutAfterShown, MethodInvoker))
        BeginInvoke(DirectCast(AddressOf StartRememberedSubscriptionRenewalAtStartup, MethodInvoker))
    End Sub

    ''' <summary>
    ''' Resumes a saved session and starts lease renewal only when the session id is non-blank and
    ''' the session is marked as remembered.
    ''' </summary>
    Private Sub StartRememberedSubscriptionRenewalAtStartup()
        If IsDisposed OrElse Disposing Then
            Exit Sub
        End If

        Try
            Dim sessionId As String = OMRSubscriptionAuthClient.ResumeSession()
            If Not String.IsNullOrWhiteSpace(sessionId) AndAlso OMRSubscriptionAuthClient.IsRememberingSession() Then
                OMRLicenseLeaseClient.StartAutomaticRenewal(sessionId)
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is CryptographicException
            ' Account data errors must not disturb the initial designer display.
        End Try
    End Sub

    Private Sub FormOMRDesigner_Resize(sender As Object, e As EventArgs)
        ' Skipped during the startup pass, since the idle finalizer positions the image once
        ' layout is settled.
        If IsStartupLayoutPassActive Then
            Exit Sub
        End If
        PositionFloatingWorkspaceImage()
    End Sub

    ''' <summary>
    ''' Settings are saved before the base call, so they are written even if a FormClosing handler
    ''' then cancels. Other forms are closed only when the close goes ahead.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
        SaveProgramSettings()
        MyBase.OnFormClosing(e)
        If e Is Nothing OrElse e.Cancel Then
            Exit Sub
        End If

        CloseAuxiliaryFormsForApplicationShutdown()
    End Sub

    ''' <summary>
    ''' Copies the open forms into a list first, because closing a form changes
    ''' Application.OpenForms and enumerating it while it changes would fail. The main form itself
    ''' is excluded.
    ''' </summary>
    Private Sub CloseAuxiliaryFormsForApplicationShutdown()
        Dim openForms As New List(Of Form)
        For Each openForm As Form In Application.OpenForms
            If openForm IsNot Nothing AndAlso Not ReferenceEquals(openForm, Me) Then
                openForms.Add(openForm)
            End If
        Next

        For Each auxiliaryForm As Form In openForms
            If auxiliaryForm Is Nothing OrElse auxiliaryForm.IsDisposed Then
                Continue For
            End If

            ' Each failure is swallowed so that one form cannot stop the rest from closing. A form
            ' still undisposed after Close, for example because its close was cancelled, is
            ' disposed directly.
            Try
                auxiliaryForm.Close()
            Catch
            End Try

            If Not auxiliaryForm.IsDisposed Then
                Try
                    auxiliaryForm.Dispose()
                Catch
                End Try
            End If
        Next
    End Sub

End Class
