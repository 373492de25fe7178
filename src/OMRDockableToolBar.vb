' Implements a toolbar control that sits on a host form and either floats over a workspace control
' or snaps to one of its edges. Attach wires the bar to the host, the workspace and three
' resize-handle labels, then LoadState restores dock position, orientation and floating location
' from a small key=value file that SaveState writes. Dragging the grip runs a MouseDown,
' MouseMove, MouseUp cycle: each move measures distances to the handles and workspace edges,
' highlights and previews the nearest edge, and the release lets an ExternalDropRequested handler
' take the bar or commits the dock. ApplyOrientation recomputes the bar's size and its grip and
' item layout, with every logical pixel size passed through ScaleLogical for the host's DPI.
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class OMRDockableToolBar

    ''' <summary>
    ''' Fill colour shared by the bar and its item host, so that the item area does not show as a
    ''' separate panel.
    ''' </summary>
    Private Shared ReadOnly ToolBarBackColor As Color = Color.FromArgb(75, 77, 82)
    ''' <summary>
    ''' One-pixel outline drawn by OnPaint around the client area.
    ''' </summary>
    Private Shared ReadOnly ToolBarBorderColor As Color = Color.FromArgb(50, 52, 56)
    ''' <summary>
    ''' Temporary back colour for the resize handle next to the edge a drag would currently dock to;
    ''' RestoreDockHandleColors puts the saved colours back.
    ''' </summary>
    Private Shared ReadOnly DockCandidateColor As Color = Color.FromArgb(255, 196, 0)

    ''' <summary>
    ''' Logical sizes are pixels at 96 DPI and are turned into device pixels by ScaleLogical; at 144
    ''' DPI the 27 slot size becomes 40.5, rounded away from zero to 41.
    ''' </summary>
    Private Const VerticalLogicalWidth As Integer = 41
    Private Const HorizontalLogicalHeight As Integer = 38
    Private Const ToolSlotLogicalSize As Integer = 27
    Private Const ToolSlotLogicalGap As Integer = 2
    Private Const GripLogicalThickness As Integer = 11
    ''' <summary>
    ''' A dock edge becomes a candidate only when it is no farther than this many scaled pixels from
    ''' the bar or the mouse.
    ''' </summary>
    Private Const SnapLogicalDistance As Integer = 42
    Private Const DockLogicalGap As Integer = 3

    ''' <summary>
    ''' Host references are null until Attach runs; most methods return early or return their input
    ''' unchanged while they are null.
    ''' </summary>
    Private _hostForm As Form
    Private _workspaceControl As Control
    Private _topResizeHandle As Label
    Private _leftResizeHandle As Label
    Private _rightResizeHandle As Label
    ''' <summary>
    ''' Handle colours captured in Attach so that highlighting during a drag can always be undone.
    ''' </summary>
    Private _topHandleOriginalColor As Color
    Private _leftHandleOriginalColor As Color
    Private _rightHandleOriginalColor As Color

    ''' <summary>
    ''' True between the grip press, or BeginExternalDrag, and the release or loss of capture;
    ''' HostLayoutChanged does nothing while it is set so it does not move the bar under the mouse.
    ''' </summary>
    Private _isDragging As Boolean
    ''' <summary>
    ''' Mouse position inside the bar's own client area at drag start; subtracting it from the
    ''' screen mouse position gives the bar's screen top-left.
    ''' </summary>
    Private _dragOffset As Point
    ''' <summary>
    ''' Edge the current drag would dock to on release; Floating means no edge is in reach.
    ''' </summary>
    Private _candidateDockPosition As OMRToolBarDockPosition

    Private _dockPosition As OMRToolBarDockPosition
    Private _orientation As OMRToolBarOrientation
    ''' <summary>
    ''' Last floating top-left, in host form client coordinates, as saved to and read from the
    ''' settings file.
    ''' </summary>
    Private _floatingLocation As Point
    Private _settingsFilePath As String

    ' Event pour drop sur fenetre/controle tiers (DataGridView, etc.)
    Public Event ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)

    Public Sub New()
        MyBase.New()

        ' Double buffering and ResizeRedraw keep the painted border correct whenever
        ' ApplyOrientation resizes the bar.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)

        ' Automatic scaling is turned off; sizes come from ScaleLogical against the host's DPI.
        AutoScaleMode = AutoScaleMode.None
        Name = "OMRDockableToolBar"
        BackColor = ToolBarBackColor
        Margin = Padding.Empty
        Padding = New Padding(3)
        TabStop = False

        ' The grip is the only drag source: its mouse events below drive the whole dock and float
        ' cycle.
        _gripControl = New OMRToolBarGrip() With {
            .Name = "GripControl",
            .Cursor = Cursors.SizeAll,
            .Margin = Padding.Empty,
            .TabStop = False
        }

        ' Wrapping is off so items stay in one row or column; ApplyOrientation sets the flow
        ' direction and the exact size.
        _toolItemsHost = New FlowLayoutPanel With {
            .Name = "ToolItemsHost",
            .AutoSize = False,
            .BackColor = ToolBarBackColor,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .WrapContents = False,
            .TabStop = False
        }

        _toolTip = New ToolTip() With {
            .AutomaticDelay = 350,
            .AutoPopDelay = 5000,
            .InitialDelay = 350,
            .ReshowDelay = 100,
            .ShowAlways = True
        }

        Controls.Add(_toolItemsHost)
        Controls.Add(_gripControl)

        AddHandler _gripControl.MouseDown, AddressOf GripControl_MouseDown
        AddHandler _gripControl.MouseMove, AddressOf GripControl_MouseMove
        AddHandler _gripControl.MouseUp, AddressOf GripControl_MouseUp
        AddHandler _gripControl.MouseCaptureChanged, AddressOf GripControl_MouseCaptureChanged

        ' Until Attach and LoadState run, the bar is a vertical floating bar at 20,20.
        _dockPosition = OMRToolBarDockPosition.Floating
        _candidateDockPosition = OMRToolBarDockPosition.Floating
        _orientation = OMRToolBarOrientation.Vertical
        _floatingLocation = New Point(20, 20)
        _settingsFilePath = BuildDefaultSettingsFilePath()

        ' Gives the bar a valid size even before any host is attached; ScaleLogical then uses 96
        ' DPI unless the bar already has a handle.
        ApplyOrientation(OMRToolBarOrientation.Vertical)
    End Sub

    ''' <summary>
    ''' Factor applied once to the width at Load; 0.8 turns a 41 pixel bar into CInt(32.8) = 33.
    ''' </summary>
    Private Const CompactToolbarWidthScale As Double = 0.8 ' Mettre à 1.0 si tu veux garder la largeur exacte.

    ''' <summary>
    ''' Guards ApplyCompactToolbarWidthOnce so that repeated Load events do not shrink the bar
    ''' again.
    ''' </summary>
    Private _compactToolbarWidthApplied As Boolean = False

    Private Sub OMRDockableToolBar_CompactWidthBridge_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ApplyCompactToolbarWidthOnce()
    End Sub

    ''' <summary>
    ''' Shrinks the bar and every nested child horizontally by the same ratio, at most once per
    ''' instance, and never below 32 pixels wide.
    ''' </summary>
    Private Sub ApplyCompactToolbarWidthOnce()
        If _compactToolbarWidthApplied OrElse IsDisposed OrElse Width <= 0 Then
            Return
        End If

        ' Set before any work so that a zero-change case still counts as applied.
        _compactToolbarWidthApplied = True

        Dim currentWidth As Integer = Width
        Dim compactWidth As Integer = Math.Max(32, CInt(currentWidth * CompactToolbarWidthScale))

        If compactWidth <> currentWidth Then
            ' Ratio of new to old width; with 41 to 33 it is about 0.805, and a child at Left 3
            ' moves to CInt(2.41) = 2.
            Dim widthRatio As Double = compactWidth / currentWidth
            ScaleChildControlsWidth(Controls, widthRatio)
            Width = compactWidth
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk that scales each child's Left and Width by the ratio, keeping every child at
    ''' least 8 pixels wide; heights and tops are left as they are.
    ''' </summary>
    Private Sub ScaleChildControlsWidth(controls As Control.ControlCollection, scaleRatio As Double)
        If controls Is Nothing OrElse controls.Count = 0 Then
            Return
        End If

        For Each childControl As Control In controls
            If childControl Is Nothing Then
                Continue For
            End If

            Dim scaledLeft As Integer = CInt(childControl.Left * scaleRatio)
            Dim scaledWidth As Integer = Math.Max(8, CInt(childControl.Width * scaleRatio))

            childControl.Left = scaledLeft
            childControl.Width = scaledWidth

            If childControl.HasChildren Then
                ScaleChildControlsWidth(childControl.Controls, scaleRatio)
            End If
        Next
    End Sub

    Public ReadOnly Property GripControl As Control
        Get
            Return _gripControl
        End Get
    End Property

    Public ReadOnly Property ToolItemsHost As FlowLayoutPanel
        Get
            Return _toolItemsHost
        End Get
    End Property

    Public ReadOnly Property DockPosition As OMRToolBarDockPosition
        Get
            Return _dockPosition
        End Get
    End Property

    Public ReadOnly Property ToolBarOrientation As OMRToolBarOrientation
        Get
            Return _orientation
        End Get
    End Property

    ''' <summary>
    ''' Path of the file used by LoadState and SaveState; blank or null values are rejected with
    ''' ArgumentException.
    ''' </summary>
    Public Property SettingsFilePath As String
        Get
            Return _settingsFilePath
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                Throw New ArgumentException("The settings file path cannot be empty.", NameOf(value))
            End If
            _settingsFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Binds the bar to a host form, the workspace it docks against and the three handles it can
    ''' snap to; every argument is required, and the call ends by restoring the saved state.
    ''' </summary>
    Public Sub Attach(hostForm As Form,
                      workspaceControl As Control,
                      topResizeHandle As Label,
                      leftResizeHandle As Label,
                      rightResizeHandle As Label)
        If hostForm Is Nothing Then
            Throw New ArgumentNullException(NameOf(hostForm))
        End If

        If workspaceControl Is Nothing Then
            Throw New ArgumentNullException(NameOf(workspaceControl))
        End If

        If topResizeHandle Is Nothing Then
            Throw New ArgumentNullException(NameOf(topResizeHandle))
        End If

        If leftResizeHandle Is Nothing Then
            Throw New ArgumentNullException(NameOf(leftResizeHandle))
        End If

        If rightResizeHandle Is Nothing Then
            Throw New ArgumentNullException(NameOf(rightResizeHandle))
        End If

        ' Removes handlers from any previously attached host first, so attaching again does not
        ' leave double subscriptions on the old or new controls.
        DetachHostEvents()

        _hostForm = hostForm
        _workspaceControl = workspaceControl
        _topResizeHandle = topResizeHandle
        _leftResizeHandle = leftResizeHandle
        _rightResizeHandle = rightResizeHandle
        ' Colours are read here, before any drag, so they hold the handles' own colours and not
        ' the highlight.
        _topHandleOriginalColor = _topResizeHandle.BackColor
        _leftHandleOriginalColor = _leftResizeHandle.BackColor
        _rightHandleOriginalColor = _rightResizeHandle.BackColor

        ' The bar must be a direct child of the host form, because Location is computed in host
        ' client coordinates throughout.
        If Parent IsNot _hostForm Then
            Parent = _hostForm
        End If

        ' Any move or resize of the form, workspace or handles re-clamps a floating bar or
        ' re-snaps a docked one.
        AddHandler _hostForm.ClientSizeChanged, AddressOf HostLayoutChanged
        AddHandler _workspaceControl.LocationChanged, AddressOf HostLayoutChanged
        AddHandler _workspaceControl.SizeChanged, AddressOf HostLayoutChanged
        AddHandler _topResizeHandle.LocationChanged, AddressOf HostLayoutChanged
        AddHandler _topResizeHandle.SizeChanged, AddressOf HostLayoutChanged
        AddHandler _leftResizeHandle.LocationChanged, AddressOf HostLayoutChanged
        AddHandler _leftResizeHandle.SizeChanged, AddressOf HostLayoutChanged
        AddHandler _rightResizeHandle.LocationChanged, AddressOf HostLayoutChanged
        AddHandler _rightResizeHandle.SizeChanged, AddressOf HostLayoutChanged

        ApplyOrientation(_orientation)
        BringToFront()
        LoadState()
    End Sub

    ''' <summary>
    ''' Starts a drag that did not begin on the grip, given a screen mouse point: the bar is made
    ''' visible, forced to floating, centred horizontally on the mouse with the grip centre under
    ''' the cursor, and clamped into the workspace.
    ''' </summary>
    Public Sub BeginExternalDrag(mouseScreenPoint As Point)
        If _hostForm Is Nothing OrElse _hostForm.IsDisposed Then
            Return
        End If

        Visible = True
        _dockPosition = OMRToolBarDockPosition.Floating
        _candidateDockPosition = OMRToolBarDockPosition.Floating

        Dim mouseClientPoint = _hostForm.PointToClient(mouseScreenPoint)
        Dim desiredLocation As New Point(
            mouseClientPoint.X - Math.Max(1, Width \ 2),
            mouseClientPoint.Y - Math.Max(1, _gripControl.Top + (_gripControl.Height \ 2)))

        Location = ConstrainClientLocation(desiredLocation)
        _floatingLocation = Location
        ' Offset is taken after clamping, so if the clamp moved the bar the mouse keeps its actual
        ' position relative to it.
        _dragOffset = PointToClient(mouseScreenPoint)
        _isDragging = True
        ' Capturing on the grip routes the following mouse moves and the release to the grip
        ' handlers, which finish this drag like a normal one.
        _gripControl.Capture = True
        BringToFront()
    End Sub

    ''' <summary>
    ''' Replaces all tool items with slotCount placeholder slots named TemporaryToolSlot1,
    ''' TemporaryToolSlot2 and so on; zero just clears the bar and negative counts throw.
    ''' </summary>
    Public Sub CreateTemporaryToolSlots(slotCount As Integer)
        If slotCount < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(slotCount))
        End If

        ClearToolItems()

        For index As Integer = 1 To slotCount
            Dim toolSlot As New OMRDockableToolSlot() With {
                .Name = "TemporaryToolSlot" & index.ToString(),
                .AccessibleName = "Future tool button " & index.ToString(),
                .TabStop = False
            }

            AddToolItem(toolSlot, "Future tool button")
        Next
    End Sub

    ''' <summary>
    ''' Adds one control to the item host at the scaled slot size, sets its tooltip and relays out
    ''' the bar so its length grows by one slot pitch.
    ''' </summary>
    Public Sub AddToolItem(toolControl As Control, Optional toolTipText As String = "")
        If toolControl Is Nothing Then
            Throw New ArgumentNullException(NameOf(toolControl))
        End If

        Dim slotSize As Integer = ScaleLogical(ToolSlotLogicalSize)
        toolControl.Size = New Size(slotSize, slotSize)
        ' Half the gap on each side gives one full gap between neighbouring slots; at 96 DPI that
        ' is 2 \ 2 = 1 pixel per side.
        toolControl.Margin = New Padding(ScaleLogical(ToolSlotLogicalGap) \ 2)

        _toolItemsHost.Controls.Add(toolControl)

        ' Blank tooltip text leaves the control without a tooltip; a named control gets the value
        ' returned by OMRLanguageBridge.T for the key "ToolTips." plus its name, with the given
        ' text passed alongside.
        If Not String.IsNullOrWhiteSpace(toolTipText) Then
            Dim localizedToolTip As String = toolTipText
            If Not String.IsNullOrWhiteSpace(toolControl.Name) Then
                localizedToolTip = OMRLanguageBridge.T("ToolTips." & toolControl.Name, toolTipText)
            End If

            _toolTip.SetToolTip(toolControl, localizedToolTip)
        End If

        ApplyOrientation(_orientation)
    End Sub

    ''' <summary>
    ''' Refreshes tooltips on all items after a language change; does nothing once the bar is
    ''' disposed.
    ''' </summary>
    Public Sub ApplyLocalizedToolTips()
        If IsDisposed Then
            Return
        End If

        ApplyLocalizedToolTipsToControls(_toolItemsHost.Controls)
    End Sub

    ''' <summary>
    ''' Recurses through nested controls; each named control's key is "ToolTips." plus its name,
    ''' passed with its current tooltip, or its AccessibleName when it has none.
    ''' </summary>
    Private Sub ApplyLocalizedToolTipsToControls(controls As Control.ControlCollection)
        For Each childControl As Control In controls
            If Not String.IsNullOrWhiteSpace(childControl.Name) Then
                Dim existingToolTip As String = _toolTip.GetToolTip(childControl)
                _toolTip.SetToolTip(
                    childControl,
                    OMRLanguageBridge.T("ToolTips." & childControl.Name,
                                        If(String.IsNullOrWhiteSpace(existingToolTip), childControl.AccessibleName, existingToolTip)))
            End If

            If childControl.Controls.Count > 0 Then
                ApplyLocalizedToolTipsToControls(childControl.Controls)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes and disposes every item, always taking index 0 so the loop never skips items while
    ''' the collection shrinks, then shrinks the bar back to one slot length.
    ''' </summary>
    Public Sub ClearToolItems()
        While _toolItemsHost.Controls.Count > 0
            Dim child = _toolItemsHost.Controls(0)
            _toolItemsHost.Controls.RemoveAt(0)
            child.Dispose()
        End While

        ApplyOrientation(_orientation)
    End Sub

    ''' <summary>
    ''' Restores dock, orientation and floating location from the settings file; without a host, a
    ''' path or the file it falls back to the default floating position.
    ''' </summary>
    Public Sub LoadState()
        If _hostForm Is Nothing OrElse String.IsNullOrWhiteSpace(_settingsFilePath) OrElse Not IO.File.Exists(_settingsFilePath) Then
            ApplyDefaultFloatingPosition()
            Return
        End If

        Try
            Dim settings = ReadSimpleSettings(_settingsFilePath)

            ' Missing keys leave these starting values, but Integer.TryParse sets its target to 0
            ' on text it cannot parse, so a malformed FloatingX gives X = 0.
            Dim savedDockPosition As Integer = 0
            Dim savedOrientation As Integer = 0
            Dim savedFloatingX As Integer = _floatingLocation.X
            Dim savedFloatingY As Integer = _floatingLocation.Y

            If settings.ContainsKey("DockPosition") Then
                Integer.TryParse(settings("DockPosition"), savedDockPosition)
            End If

            If settings.ContainsKey("Orientation") Then
                Integer.TryParse(settings("Orientation"), savedOrientation)
            End If

            If settings.ContainsKey("FloatingX") Then
                Integer.TryParse(settings("FloatingX"), savedFloatingX)
            End If

            If settings.ContainsKey("FloatingY") Then
                Integer.TryParse(settings("FloatingY"), savedFloatingY)
            End If

            ' Out-of-range numbers are replaced with 0 rather than cast into undefined enum
            ' values.
            If Not [Enum].IsDefined(GetType(OMRToolBarDockPosition), savedDockPosition) Then
                savedDockPosition = 0
            End If

            If Not [Enum].IsDefined(GetType(OMRToolBarOrientation), savedOrientation) Then
                savedOrientation = 0
            End If

            ' The floating location is restored and clamped even when a dock is saved, so a later
            ' float returns to a known point.
            _floatingLocation = New Point(savedFloatingX, savedFloatingY)
            Location = ConstrainClientLocation(_floatingLocation)

            Dim savedDockPositionEnum = CType(savedDockPosition, OMRToolBarDockPosition)

            If savedDockPositionEnum = OMRToolBarDockPosition.Floating Then
                _dockPosition = OMRToolBarDockPosition.Floating
                ' Orientation from the file is applied only when floating; a docked bar takes its
                ' orientation from the edge inside ApplyDockPosition.
                ApplyOrientation(CType(savedOrientation, OMRToolBarOrientation))
                Location = ConstrainClientLocation(_floatingLocation)
            Else
                ' ApplyDockPosition also sets _dockPosition and places the bar along the workspace
                ' edge using the bar's current centre.
                ApplyDockPosition(savedDockPositionEnum)
            End If

            BringToFront()
        Catch ex As IO.IOException
            ApplyDefaultFloatingPosition()
        Catch ex As UnauthorizedAccessException
            ApplyDefaultFloatingPosition()
        Catch ex As ArgumentException
            ApplyDefaultFloatingPosition()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current state as a sectioned key=value file, creating the folder when needed.
    ''' </summary>
    Public Sub SaveState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) Then
            Return
        End If

        ' The current Location is stored as the floating location even when docked, so FloatingX
        ' and FloatingY then hold the docked spot.
        _floatingLocation = Location

        Try
            Dim directory = IO.Path.GetDirectoryName(_settingsFilePath)

            If Not String.IsNullOrWhiteSpace(directory) Then
                IO.Directory.CreateDirectory(directory)
            End If

            ' Enum values are written as integers, which is the form LoadState parses back.
            Dim lines = {
                "[DockableToolBar]",
                "DockPosition=" & CInt(_dockPosition).ToString(),
                "Orientation=" & CInt(_orientation).ToString(),
                "FloatingX=" & _floatingLocation.X.ToString(),
                "FloatingY=" & _floatingLocation.Y.ToString()
            }

            ' IO and access errors are caught and ignored, so the caller gets no signal that the
            ' save did not happen.
            IO.File.WriteAllLines(_settingsFilePath, lines)
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' DrawRectangle covers width plus one pixels, so one is taken off to keep the right and
        ' bottom lines inside the client area; Max stops a negative size on a zero-size bar.
        Dim rectangle As New Rectangle(0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))

        Using pen As New Pen(ToolBarBorderColor, 1.0F)
            e.Graphics.DrawRectangle(pen, rectangle)
        End Using
    End Sub

    ''' <summary>
    ''' Only the left button starts a drag, and only after Attach.
    ''' </summary>
    Private Sub GripControl_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _hostForm Is Nothing Then
            Return
        End If

        _isDragging = True
        _candidateDockPosition = OMRToolBarDockPosition.Floating

        ' The grip-relative press point is converted through screen coordinates into the bar's
        ' client coordinates, which is what MouseMove subtracts from.
        Dim mouseClientPoint = PointToClient(_gripControl.PointToScreen(e.Location))
        _dragOffset = mouseClientPoint

        ' A docked bar is switched to floating at once but its previous floating location is kept;
        ' a floating bar records where it started.
        If _dockPosition = OMRToolBarDockPosition.Floating Then
            _floatingLocation = Location
        Else
            _dockPosition = OMRToolBarDockPosition.Floating
        End If

        _gripControl.Capture = True
        BringToFront()
    End Sub

    ''' <summary>
    ''' Runs on each move while dragging: computes where the bar would be, finds the nearest dock
    ''' edge and either previews the dock or moves the bar freely inside the workspace.
    ''' </summary>
    Private Sub GripControl_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _isDragging OrElse _hostForm Is Nothing Then
            Return
        End If

        Dim screenMouseLocation = MousePosition
        Dim desiredLocation As New Point(screenMouseLocation.X - _dragOffset.X,
                                         screenMouseLocation.Y - _dragOffset.Y)
        ' The candidate test uses the bar's size as it is now, before any orientation change this
        ' move may trigger.
        Dim toolBarScreenRectangle As New Rectangle(desiredLocation, Size)
        Dim nextCandidatePosition = DetectDockPosition(toolBarScreenRectangle, screenMouseLocation)

        ' Highlight and orientation change only when the candidate changes, so the bar is not
        ' resized on every move; a Floating candidate keeps whatever orientation the bar already
        ' has.
        If nextCandidatePosition <> _candidateDockPosition Then
            RestoreDockHandleColors()
            _candidateDockPosition = nextCandidatePosition
            HighlightDockCandidate(_candidateDockPosition)

            Select Case _candidateDockPosition
                Case OMRToolBarDockPosition.Top, OMRToolBarDockPosition.Bottom
                    ApplyOrientation(OMRToolBarOrientation.Horizontal)
                Case OMRToolBarDockPosition.Left, OMRToolBarDockPosition.Right
                    ApplyOrientation(OMRToolBarOrientation.Vertical)
            End Select
        End If

        If _candidateDockPosition = OMRToolBarDockPosition.Floating Then
            SetLocationFromScreen(desiredLocation, True)
        Else
            ' The previewed dock spot is not clamped into the workspace, matching where
            ' ApplyDockPosition will put it on release.
            PreviewDockPosition(_candidateDockPosition, screenMouseLocation)
        End If
    End Sub

    ''' <summary>
    ''' Ends a drag on left release: the host may claim the drop first, otherwise the candidate edge
    ''' is committed or the bar stays floating where it is.
    ''' </summary>
    Private Sub GripControl_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not _isDragging Then
            Return
        End If

        ' The flag is cleared before capture is released because releasing capture raises
        ' MouseCaptureChanged, which would otherwise treat this as a lost capture.
        _isDragging = False
        _gripControl.Capture = False
        RestoreDockHandleColors()

        ' The drop point is the screen mouse position, so handlers can test it against their own
        ' screen rectangles.
        Dim dropEventArgs As New OMRToolWindowDropEventArgs(MousePosition)
        RaiseEvent ExternalDropRequested(Me, dropEventArgs)

        ' When a handler claims the drop the bar keeps its current location and stays floating,
        ' and _floatingLocation is not updated.
        If dropEventArgs.Handled Then
            ' La toolbar a été récupérée par une fenêtre tierce (ex: DataGridView).
            _candidateDockPosition = OMRToolBarDockPosition.Floating
            Return
        End If

        If _candidateDockPosition = OMRToolBarDockPosition.Floating Then
            _dockPosition = OMRToolBarDockPosition.Floating
            _floatingLocation = Location
        Else
            ' ApplyDockPosition recomputes the position from the bar's own centre, so the
            ' committed spot can differ slightly from the last preview if the size changed.
            ApplyDockPosition(_candidateDockPosition)
        End If

        _candidateDockPosition = OMRToolBarDockPosition.Floating
        BringToFront()
    End Sub

    Private Sub GripControl_MouseCaptureChanged(sender As Object, e As EventArgs)
        ' Capture taken away before the release ends the drag where the bar now stands.
        If Not _isDragging OrElse _gripControl.Capture Then
            Return
        End If

        _isDragging = False
        RestoreDockHandleColors()
        _candidateDockPosition = OMRToolBarDockPosition.Floating
        ' Even if the preview was showing a dock edge, the bar is recorded as floating at that
        ' spot.
        _dockPosition = OMRToolBarDockPosition.Floating
        _floatingLocation = Location
    End Sub

    ''' <summary>
    ''' Keeps the bar in place when the host layout changes: a floating bar is clamped back into the
    ''' workspace and a docked bar is re-snapped to its edge.
    ''' </summary>
    Private Sub HostLayoutChanged(sender As Object, e As EventArgs)
        If _isDragging OrElse _hostForm Is Nothing Then
            Return
        End If

        If _dockPosition = OMRToolBarDockPosition.Floating Then
            Location = ConstrainClientLocation(Location)
            _floatingLocation = Location
        Else
            ApplyDockPosition(_dockPosition)
        End If

        BringToFront()
    End Sub

    ''' <summary>
    ''' Sets orientation and recomputes every size: items get the scaled slot size, and the bar is
    ''' one fixed thickness across and padding, grip and slot pitch times item count along.
    ''' </summary>
    Private Sub ApplyOrientation(newOrientation As OMRToolBarOrientation)
        _orientation = newOrientation

        Dim paddingSize As Integer = ScaleLogical(3)
        Dim gripThickness As Integer = ScaleLogical(GripLogicalThickness)
        Dim slotSize As Integer = ScaleLogical(ToolSlotLogicalSize)
        Dim slotGap As Integer = ScaleLogical(ToolSlotLogicalGap)
        Dim slotPitch As Integer = slotSize + slotGap
        ' With zero items the item host still keeps one slot pitch, so an empty bar has a usable
        ' size.
        Dim childCount As Integer = _toolItemsHost.Controls.Count

        For Each childControl As Control In _toolItemsHost.Controls
            childControl.Size = New Size(slotSize, slotSize)
            childControl.Margin = New Padding(slotGap \ 2)
        Next

        Padding = New Padding(paddingSize)

        SuspendLayout()

        If _orientation = OMRToolBarOrientation.Vertical Then
            _toolItemsHost.FlowDirection = FlowDirection.TopDown

            ' The grip is given the opposite orientation to the bar, so in a vertical bar it spans
            ' the width across the top.
            _gripControl.GripOrientation = OMRToolBarOrientation.Horizontal

            Dim itemsHostWidth = slotPitch
            ' At 96 DPI with three items: pitch 27 + 2 = 29, host height 87, bar height 3 * 2 + 11
            ' + 87 = 104 and width 41.
            Dim itemsHostHeight = Math.Max(slotPitch, slotPitch * childCount)

            Width = ScaleLogical(VerticalLogicalWidth)
            Height = paddingSize * 2 + gripThickness + itemsHostHeight

            _gripControl.Location = New Point(paddingSize, paddingSize)
            _gripControl.Size = New Size(Math.Max(1, Width - paddingSize * 2), gripThickness)

            _toolItemsHost.Location = New Point(paddingSize, paddingSize + gripThickness)
            _toolItemsHost.Size = New Size(itemsHostWidth, itemsHostHeight)
        Else
            _toolItemsHost.FlowDirection = FlowDirection.LeftToRight

            _gripControl.GripOrientation = OMRToolBarOrientation.Vertical

            ' At 96 DPI with three items: host width 87, bar width 104 and height 38, with the
            ' grip as a column on the left.
            Dim itemsHostWidth = Math.Max(slotPitch, slotPitch * childCount)
            Dim itemsHostHeight = slotPitch

            Width = paddingSize * 2 + gripThickness + itemsHostWidth
            Height = ScaleLogical(HorizontalLogicalHeight)

            _gripControl.Location = New Point(paddingSize, paddingSize)
            _gripControl.Size = New Size(gripThickness, Math.Max(1, Height - paddingSize * 2))

            _toolItemsHost.Location = New Point(paddingSize + gripThickness, paddingSize)
            _toolItemsHost.Size = New Size(itemsHostWidth, itemsHostHeight)
        End If

        ' Layout is suspended while sizes change so the flow panel arranges its items once, with
        ' the final size.
        ResumeLayout(True)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the closest dock edge within snap distance, or Floating; ties keep the earlier
    ''' candidate because later ones must be strictly closer.
    ''' </summary>
    Private Function DetectDockPosition(toolBarScreenRectangle As Rectangle, mouseScreenPoint As Point) As OMRToolBarDockPosition
        Dim snapDistance As Integer = ScaleLogical(SnapLogicalDistance)
        Dim bestPosition As OMRToolBarDockPosition = OMRToolBarDockPosition.Floating
        Dim bestDistance As Double = Double.MaxValue

        ' Handles are measured by the gap between the bar's rectangle and the handle, so any
        ' overlap counts as distance 0.
        EvaluateDockCandidate(toolBarScreenRectangle, _topResizeHandle, OMRToolBarDockPosition.Top, snapDistance, bestPosition, bestDistance)
        EvaluateDockCandidate(toolBarScreenRectangle, _leftResizeHandle, OMRToolBarDockPosition.Left, snapDistance, bestPosition, bestDistance)
        EvaluateDockCandidate(toolBarScreenRectangle, _rightResizeHandle, OMRToolBarDockPosition.Right, snapDistance, bestPosition, bestDistance)
        ' Workspace edges are measured from the mouse point instead, and only when the mouse lies
        ' within that edge's span.
        EvaluateWorkspaceHorizontalEdgeCandidate(mouseScreenPoint, OMRToolBarDockPosition.Top, snapDistance, bestPosition, bestDistance)
        EvaluateWorkspaceHorizontalEdgeCandidate(mouseScreenPoint, OMRToolBarDockPosition.Bottom, snapDistance, bestPosition, bestDistance)
        EvaluateWorkspaceVerticalEdgeCandidate(mouseScreenPoint, OMRToolBarDockPosition.Left, snapDistance, bestPosition, bestDistance)
        EvaluateWorkspaceVerticalEdgeCandidate(mouseScreenPoint, OMRToolBarDockPosition.Right, snapDistance, bestPosition, bestDistance)

        Return bestPosition
    End Function

    ''' <summary>
    ''' Candidate for the workspace top or bottom edge: vertical distance from the mouse to that
    ''' edge, used only when the mouse X lies within the workspace; other positions are ignored.
    ''' </summary>
    Private Sub EvaluateWorkspaceHorizontalEdgeCandidate(mouseScreenPoint As Point,
                                                         targetPosition As OMRToolBarDockPosition,
                                                         snapDistance As Integer,
                                                         ByRef bestPosition As OMRToolBarDockPosition,
                                                         ByRef bestDistance As Double)
        If _workspaceControl Is Nothing OrElse _workspaceControl.IsDisposed OrElse Not _workspaceControl.Visible Then
            Return
        End If

        If targetPosition <> OMRToolBarDockPosition.Top AndAlso targetPosition <> OMRToolBarDockPosition.Bottom Then
            Return
        End If

        Dim workspaceScreenRectangle = _workspaceControl.RectangleToScreen(_workspaceControl.ClientRectangle)

        If mouseScreenPoint.X < workspaceScreenRectangle.Left OrElse mouseScreenPoint.X > workspaceScreenRectangle.Right Then
            Return
        End If

        Dim distance As Double

        If targetPosition = OMRToolBarDockPosition.Top Then
            ' Absolute distance, so the mouse may be just inside or just outside the edge; 30
            ' pixels above the top edge counts as 30.
            distance = Math.Abs(mouseScreenPoint.Y - workspaceScreenRectangle.Top)
        Else
            distance = Math.Abs(mouseScreenPoint.Y - workspaceScreenRectangle.Bottom)
        End If

        If distance <= snapDistance AndAlso distance < bestDistance Then
            bestPosition = targetPosition
            bestDistance = distance
        End If
    End Sub

    ''' <summary>
    ''' Candidate for the workspace left or right edge, measured horizontally from the mouse when
    ''' its Y lies within the workspace; other positions are ignored.
    ''' </summary>
    Private Sub EvaluateWorkspaceVerticalEdgeCandidate(mouseScreenPoint As Point,
                                                       targetPosition As OMRToolBarDockPosition,
                                                       snapDistance As Integer,
                                                       ByRef bestPosition As OMRToolBarDockPosition,
                                                       ByRef bestDistance As Double)
        If _workspaceControl Is Nothing OrElse _workspaceControl.IsDisposed OrElse Not _workspaceControl.Visible Then
            Return
        End If

        If targetPosition <> OMRToolBarDockPosition.Left AndAlso targetPosition <> OMRToolBarDockPosition.Right Then
            Return
        End If

        Dim workspaceScreenRectangle = _workspaceControl.RectangleToScreen(_workspaceControl.ClientRectangle)

        If mouseScreenPoint.Y < workspaceScreenRectangle.Top OrElse mouseScreenPoint.Y > workspaceScreenRectangle.Bottom Then
            Return
        End If

        Dim distance As Double

        If targetPosition = OMRToolBarDockPosition.Left Then
            distance = Math.Abs(mouseScreenPoint.X - workspaceScreenRectangle.Left)
        Else
            distance = Math.Abs(mouseScreenPoint.X - workspaceScreenRectangle.Right)
        End If

        If distance <= snapDistance AndAlso distance < bestDistance Then
            bestPosition = targetPosition
            bestDistance = distance
        End If
    End Sub

    ''' <summary>
    ''' Candidate for a resize handle: hidden, disposed or missing handles never win, and a visible
    ''' one wins only within snap distance and closer than the current best.
    ''' </summary>
    Private Sub EvaluateDockCandidate(toolBarScreenRectangle As Rectangle,
                                      targetHandle As Control,
                                      targetPosition As OMRToolBarDockPosition,
                                      snapDistance As Integer,
                                      ByRef bestPosition As OMRToolBarDockPosition,
                                      ByRef bestDistance As Double)
        If targetHandle Is Nothing OrElse targetHandle.IsDisposed OrElse Not targetHandle.Visible Then
            Return
        End If

        Dim handleScreenRectangle = targetHandle.RectangleToScreen(targetHandle.ClientRectangle)
        Dim distance = DistanceBetweenRectangles(toolBarScreenRectangle, handleScreenRectangle)

        If distance <= snapDistance AndAlso distance < bestDistance Then
            bestPosition = targetPosition
            bestDistance = distance
        End If
    End Sub

    ''' <summary>
    ''' Euclidean distance between the nearest edges of two rectangles, 0 when they overlap; gaps of
    ''' 3 and 4 give 5, and a 10 pixel horizontal gap with overlapping rows gives 10.
    ''' </summary>
    Private Shared Function DistanceBetweenRectangles(firstRectangle As Rectangle, secondRectangle As Rectangle) As Double
        Dim horizontalGap As Integer = 0
        Dim verticalGap As Integer = 0

        If firstRectangle.Right < secondRectangle.Left Then
            horizontalGap = secondRectangle.Left - firstRectangle.Right
        ElseIf secondRectangle.Right < firstRectangle.Left Then
            horizontalGap = firstRectangle.Left - secondRectangle.Right
        End If

        If firstRectangle.Bottom < secondRectangle.Top Then
            verticalGap = secondRectangle.Top - firstRectangle.Bottom
        ElseIf secondRectangle.Bottom < firstRectangle.Top Then
            verticalGap = firstRectangle.Top - secondRectangle.Bottom
        End If

        Return Math.Sqrt(horizontalGap * horizontalGap + verticalGap * verticalGap)
    End Function

    ''' <summary>
    ''' Colours only the handle for the candidate; Bottom and Floating have no handle and highlight
    ''' nothing.
    ''' </summary>
    Private Sub HighlightDockCandidate(candidatePosition As OMRToolBarDockPosition)
        Select Case candidatePosition
            Case OMRToolBarDockPosition.Top
                _topResizeHandle.BackColor = DockCandidateColor
            Case OMRToolBarDockPosition.Left
                _leftResizeHandle.BackColor = DockCandidateColor
            Case OMRToolBarDockPosition.Right
                _rightResizeHandle.BackColor = DockCandidateColor
        End Select
    End Sub

    ''' <summary>
    ''' Each handle gets back the colour saved in Attach; null checks make this harmless before
    ''' Attach.
    ''' </summary>
    Private Sub RestoreDockHandleColors()
        If _topResizeHandle IsNot Nothing Then
            _topResizeHandle.BackColor = _topHandleOriginalColor
        End If

        If _leftResizeHandle IsNot Nothing Then
            _leftResizeHandle.BackColor = _leftHandleOriginalColor
        End If

        If _rightResizeHandle IsNot Nothing Then
            _rightResizeHandle.BackColor = _rightHandleOriginalColor
        End If
    End Sub

    ''' <summary>
    ''' Moves the bar to the spot it would dock to, centred along the edge on the mouse, without
    ''' clamping.
    ''' </summary>
    Private Sub PreviewDockPosition(dockPosition As OMRToolBarDockPosition, mouseScreenPoint As Point)
        Dim dockLocation = CalculateDockScreenLocation(dockPosition, mouseScreenPoint)
        SetLocationFromScreen(dockLocation, False)
    End Sub

    ''' <summary>
    ''' Sets orientation for the edge, records the dock and places the bar along the edge; any other
    ''' value falls back to floating at the saved floating location.
    ''' </summary>
    Private Sub ApplyDockPosition(newDockPosition As OMRToolBarDockPosition)
        Select Case newDockPosition
            Case OMRToolBarDockPosition.Top, OMRToolBarDockPosition.Bottom
                ApplyOrientation(OMRToolBarOrientation.Horizontal)
            Case OMRToolBarDockPosition.Left, OMRToolBarDockPosition.Right
                ApplyOrientation(OMRToolBarOrientation.Vertical)
            Case Else
                _dockPosition = OMRToolBarDockPosition.Floating
                Location = ConstrainClientLocation(_floatingLocation)
                Return
        End Select

        _dockPosition = newDockPosition

        ' The bar's own current centre stands in for the mouse, so a re-snap keeps the bar at the
        ' same point along the edge.
        Dim fakeMousePoint = PointToScreen(New Point(Width \ 2, Height \ 2))
        Dim dockLocation = CalculateDockScreenLocation(_dockPosition, fakeMousePoint)
        SetLocationFromScreen(dockLocation, False)
        BringToFront()
    End Sub

    ''' <summary>
    ''' Returns the screen top-left for docking at an edge, centring the bar on the mouse along the
    ''' edge and clamping it to the workspace span; without a workspace, or for Floating, the mouse
    ''' point is returned as is.
    ''' </summary>
    Private Function CalculateDockScreenLocation(dockPosition As OMRToolBarDockPosition, mouseScreenPoint As Point) As Point
        If _workspaceControl Is Nothing Then
            Return mouseScreenPoint
        End If

        Dim workspaceScreenRectangle = _workspaceControl.RectangleToScreen(_workspaceControl.ClientRectangle)
        Dim dockGap As Integer = ScaleLogical(DockLogicalGap)

        Select Case dockPosition
            Case OMRToolBarDockPosition.Top
                Dim leftX As Integer = ConstrainValue(mouseScreenPoint.X - (Width \ 2),
                                                      workspaceScreenRectangle.Left,
                                                      workspaceScreenRectangle.Right - Width)
                ' Sits just below the top handle when it is visible, else a gap below the
                ' workspace top; with handle Bottom 100 and gap 3 the bar top is 103.
                Dim topY As Integer = workspaceScreenRectangle.Top + dockGap

                If _topResizeHandle IsNot Nothing AndAlso Not _topResizeHandle.IsDisposed AndAlso _topResizeHandle.Visible Then
                    Dim handleScreenRectangle = _topResizeHandle.RectangleToScreen(_topResizeHandle.ClientRectangle)
                    topY = handleScreenRectangle.Bottom + dockGap
                End If

                Return New Point(leftX, topY)

            Case OMRToolBarDockPosition.Bottom
                Dim leftX As Integer = ConstrainValue(mouseScreenPoint.X - (Width \ 2),
                                                      workspaceScreenRectangle.Left,
                                                      workspaceScreenRectangle.Right - Width)
                ' Bottom has no handle, so the bar sits a gap above the workspace bottom edge.
                Dim topY As Integer = workspaceScreenRectangle.Bottom - Height - dockGap
                Return New Point(leftX, topY)

            Case OMRToolBarDockPosition.Left
                Dim topY As Integer = ConstrainValue(mouseScreenPoint.Y - (Height \ 2),
                                                     workspaceScreenRectangle.Top,
                                                     workspaceScreenRectangle.Bottom - Height)
                Dim leftX As Integer = workspaceScreenRectangle.Left + dockGap

                If _leftResizeHandle IsNot Nothing AndAlso Not _leftResizeHandle.IsDisposed AndAlso _leftResizeHandle.Visible Then
                    Dim handleScreenRectangle = _leftResizeHandle.RectangleToScreen(_leftResizeHandle.ClientRectangle)
                    leftX = handleScreenRectangle.Right + dockGap
                End If

                Return New Point(leftX, topY)

            Case OMRToolBarDockPosition.Right
                Dim topY As Integer = ConstrainValue(mouseScreenPoint.Y - (Height \ 2),
                                                     workspaceScreenRectangle.Top,
                                                     workspaceScreenRectangle.Bottom - Height)
                ' With workspace Right 800, width 41 and gap 3 the bar's left is 756; a visible
                ' right handle moves it to the handle's left minus width and gap.
                Dim leftX As Integer = workspaceScreenRectangle.Right - Width - dockGap

                If _rightResizeHandle IsNot Nothing AndAlso Not _rightResizeHandle.IsDisposed AndAlso _rightResizeHandle.Visible Then
                    Dim handleScreenRectangle = _rightResizeHandle.RectangleToScreen(_rightResizeHandle.ClientRectangle)
                    leftX = handleScreenRectangle.Left - Width - dockGap
                End If

                Return New Point(leftX, topY)
        End Select

        Return mouseScreenPoint
    End Function

    ''' <summary>
    ''' Converts a screen point into host client coordinates and moves the bar there, optionally
    ''' clamped into the workspace; does nothing before Attach.
    ''' </summary>
    Private Sub SetLocationFromScreen(screenLocation As Point, constrainToWorkspace As Boolean)
        If _hostForm Is Nothing Then
            Return
        End If

        Dim clientLocation = _hostForm.PointToClient(screenLocation)

        If constrainToWorkspace Then
            clientLocation = ConstrainClientLocation(clientLocation)
        End If

        Location = clientLocation
        BringToFront()
    End Sub

    ''' <summary>
    ''' Clamps a host-client top-left so the whole bar stays inside the workspace's client area;
    ''' before Attach the point is returned unchanged.
    ''' </summary>
    Private Function ConstrainClientLocation(desiredLocation As Point) As Point
        If _hostForm Is Nothing OrElse _workspaceControl Is Nothing Then
            Return desiredLocation
        End If

        Dim workspaceScreenRectangle = _workspaceControl.RectangleToScreen(_workspaceControl.ClientRectangle)
        ' The workspace origin is converted through screen coordinates because the workspace need
        ' not be a direct child of the form.
        Dim workspaceClientPoint = _hostForm.PointToClient(workspaceScreenRectangle.Location)

        Dim minimumX As Integer = workspaceClientPoint.X
        Dim minimumY As Integer = workspaceClientPoint.Y
        Dim maximumX As Integer = workspaceClientPoint.X + workspaceScreenRectangle.Width - Width
        Dim maximumY As Integer = workspaceClientPoint.Y + workspaceScreenRectangle.Height - Height

        Return New Point(ConstrainValue(desiredLocation.X, minimumX, maximumX),
                         ConstrainValue(desiredLocation.Y, minimumY, maximumY))
    End Function

    ''' <summary>
    ''' Clamps a value to a range; when the range is empty, because the bar is larger than the
    ''' workspace, the minimum wins and the bar is pinned to the left or top.
    ''' </summary>
    Private Shared Function ConstrainValue(value As Integer, minimum As Integer, maximum As Integer) As Integer
        If maximum < minimum Then
            Return minimum
        End If

        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    ''' <summary>
    ''' Resets to a vertical floating bar 18 scaled pixels inside the workspace's top-left, clamped,
    ''' or at the stored floating location when not attached.
    ''' </summary>
    Private Sub ApplyDefaultFloatingPosition()
        _dockPosition = OMRToolBarDockPosition.Floating
        ApplyOrientation(OMRToolBarOrientation.Vertical)

        If _hostForm Is Nothing OrElse _workspaceControl Is Nothing Then
            Location = _floatingLocation
            Return
        End If

        Dim workspaceScreenRectangle = _workspaceControl.RectangleToScreen(_workspaceControl.ClientRectangle)
        Dim defaultWorkspaceMargin As Integer = ScaleLogical(18)
        Dim defaultScreenLocation As New Point(
            workspaceScreenRectangle.Left + defaultWorkspaceMargin,
            workspaceScreenRectangle.Top + defaultWorkspaceMargin)

        SetLocationFromScreen(defaultScreenLocation, True)
        _floatingLocation = Location
    End Sub

    ''' <summary>
    ''' Converts logical pixels to device pixels using the host's DPI, else the bar's own once it
    ''' has a handle, else 96; the result is at least 1.
    ''' </summary>
    Private Function ScaleLogical(logicalValue As Integer) As Integer
        Dim dpiValue As Integer = 96

        If _hostForm IsNot Nothing AndAlso Not _hostForm.IsDisposed Then
            dpiValue = DeviceDpiOf(_hostForm)
        ElseIf IsHandleCreated Then
            dpiValue = DeviceDpiOf(Me)
        End If

        Return Math.Max(1, CInt(Math.Round(logicalValue * (dpiValue / 96.0R), MidpointRounding.AwayFromZero)))
    End Function

    Private Shared Function BuildDefaultSettingsFilePath() As String
        Return OMRUserStorage.IniPath("omr_dockable_toolbar.ini")
    End Function

    ''' <summary>
    ''' Parses key=value lines, skipping blanks, lines starting with ; or #, and bracketed section
    ''' headers; keys are case-insensitive, a later duplicate overwrites an earlier one, and values
    ''' keep any further = signs.
    ''' </summary>
    Private Shared Function ReadSimpleSettings(filePath As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim lines = IO.File.ReadAllLines(filePath)

        For Each rawLine In lines
            Dim line = rawLine.Trim()

            If line.Length = 0 OrElse line.StartsWith(";", StringComparison.Ordinal) OrElse line.StartsWith("#", StringComparison.Ordinal) Then
                Continue For
            End If

            If line.StartsWith("[", StringComparison.Ordinal) AndAlso line.EndsWith("]", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim separatorIndex = line.IndexOf("="c)

            ' Lines with no = or starting with = have no key and are skipped.
            If separatorIndex <= 0 Then
                Continue For
            End If

            Dim key = line.Substring(0, separatorIndex).Trim()
            Dim settingValue = line.Substring(separatorIndex + 1).Trim()
            values(key) = settingValue
        Next

        Return values
    End Function

    ''' <summary>
    ''' Unhooks HostLayoutChanged from every host control that is set, so the old host no longer
    ''' moves the bar after Attach switches hosts.
    ''' </summary>
    Private Sub DetachHostEvents()
        If _hostForm IsNot Nothing Then
            RemoveHandler _hostForm.ClientSizeChanged, AddressOf HostLayoutChanged
        End If

        If _workspaceControl IsNot Nothing Then
            RemoveHandler _workspaceControl.LocationChanged, AddressOf HostLayoutChanged
            RemoveHandler _workspaceControl.SizeChanged, AddressOf HostLayoutChanged
        End If

        If _topResizeHandle IsNot Nothing Then
            RemoveHandler _topResizeHandle.LocationChanged, AddressOf HostLayoutChanged
            RemoveHandler _topResizeHandle.SizeChanged, AddressOf HostLayoutChanged
        End If

        If _leftResizeHandle IsNot Nothing Then
            RemoveHandler _leftResizeHandle.LocationChanged, AddressOf HostLayoutChanged
            RemoveHandler _leftResizeHandle.SizeChanged, AddressOf HostLayoutChanged
        End If

        If _rightResizeHandle IsNot Nothing Then
            RemoveHandler _rightResizeHandle.LocationChanged, AddressOf HostLayoutChanged
            RemoveHandler _rightResizeHandle.SizeChanged, AddressOf HostLayoutChanged
        End If
    End Sub

End Class
