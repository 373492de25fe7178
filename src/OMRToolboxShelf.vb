' Provides a dockable strip of slots where toolbox kinds can be parked, either floating inside a
' host control or snapped to one of its four edges. Attach places the shelf in the host and
' restores saved state from an INI file, and changes to slots, collapse or docking are written
' back through SaveState. Dragging the grip runs through MouseDown, MouseMove and MouseUp (or loss
' of capture): these pick a dock candidate, switch orientation and reposition the shelf live, then
' commit in FinishShelfDrag. ApplyOrientation sizes the shelf and its children, so paths that
' change slot count, orientation or collapse call it before positioning. Layout sizes are kept in
' 96-DPI logical units and scaled on use.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO

Friend NotInheritable Class OMRToolboxShelf
    Inherits UserControl

    ''' <summary>
    ''' Four slots are created up front, and no path adds a slot once ten exist; loaded counts are
    ''' clamped to 0..10.
    ''' </summary>
    Private Const DefaultSlotCount As Integer = 4
    Private Const MaximumSlotCount As Integer = 10
    ''' <summary>
    ''' From here on, values are logical pixels at 96 DPI that ScaleLogical converts to device
    ''' pixels, e.g. SlotLogicalSize 34 becomes 51 at 144 DPI.
    ''' </summary>
    Private Const SlotLogicalSize As Integer = 34
    Private Const SlotLogicalGap As Integer = 4
    Private Const GripLogicalThickness As Integer = 10
    Private Const OuterPaddingLogical As Integer = 4
    Private Const PlusLogicalWidth As Integer = 30
    ''' <summary>
    ''' Distance from a host edge, measured at the mouse pointer, within which a drag snaps to that
    ''' edge.
    ''' </summary>
    Private Const SnapLogicalDistance As Integer = 34
    ''' <summary>
    ''' Inset kept between a docked shelf and the edge it is docked to.
    ''' </summary>
    Private Const DockLogicalGap As Integer = 4

    ''' <summary>
    ''' The items host and the adjust panel use the same back color so the shelf reads as one
    ''' surface; OnPaint outlines it with the border color.
    ''' </summary>
    Private Shared ReadOnly ShelfBackColor As Color = Color.FromArgb(69, 71, 76)
    Private Shared ReadOnly ShelfBorderColor As Color = Color.FromArgb(46, 48, 52)

    ''' <summary>
    ''' Control the shelf lives in and is clamped to, set by Attach; while it is Nothing the
    ''' positioning helpers return the proposed point unchanged and docking is skipped.
    ''' </summary>
    Private _hostControl As Control
    Private ReadOnly _grip As OMRToolboxShelfGrip
    Private ReadOnly _itemsHost As FlowLayoutPanel
    Private ReadOnly _toggleAllButton As OMRToolboxShelfToggleButton
    Private ReadOnly _slotAdjustHost As Panel
    Private ReadOnly _minusButton As OMRToolboxShelfMinusButton
    Private ReadOnly _plusButton As OMRToolboxShelfPlusButton
    Private ReadOnly _toolTip As ToolTip
    ''' <summary>
    ''' Slots in display order; index i is persisted as key Slot(i+1) and named
    ''' ToolboxShelfSlot(i+1), which RenumberShelfSlots keeps contiguous after removals.
    ''' </summary>
    Private ReadOnly _slots As New List(Of OMRToolboxShelfSlot)
    ''' <summary>
    ''' Current layout orientation, written only by ApplyOrientation and persisted, though a docked
    ''' shelf derives it from its edge on load.
    ''' </summary>
    Private _orientation As OMRToolboxShelfOrientation = OMRToolboxShelfOrientation.Horizontal
    ''' <summary>
    ''' Committed dock state; a drag sets it to Floating once the pointer passes the click threshold
    ''' and commits the final edge when the drag finishes.
    ''' </summary>
    Private _dockPosition As OMRToolboxShelfDockPosition = OMRToolboxShelfDockPosition.Floating
    ''' <summary>
    ''' Edge the drag is currently snapping to, recomputed on every mouse move; it is reset to
    ''' Floating whenever no drag is in progress so a stale edge can't be committed.
    ''' </summary>
    Private _candidateDockPosition As OMRToolboxShelfDockPosition = OMRToolboxShelfDockPosition.Floating
    ''' <summary>
    ''' Last floating position in host client coordinates, kept while docked so it is still saved
    ''' and restored.
    ''' </summary>
    Private _floatingLocation As Point
    ''' <summary>
    ''' _isDragging is set by a left press on the grip; _dragMoved stays False until the pointer
    ''' travels 3 pixels, which separates a click or double-click from a real move.
    ''' </summary>
    Private _isDragging As Boolean = False
    Private _dragMoved As Boolean = False
    ''' <summary>
    ''' Pointer position inside the shelf at press time, subtracted from the pointer's host position
    ''' so the shelf keeps the same grab point while moving.
    ''' </summary>
    Private _dragOffset As Point
    Private _dragStartScreen As Point
    ''' <summary>
    ''' INI file for persisted state; when blank, LoadState falls back to the default location and
    ''' SaveState writes nothing.
    ''' </summary>
    Private _settingsFilePath As String
    ''' <summary>
    ''' When True only the grip is shown; ApplyOrientation hides the items host and shrinks the
    ''' shelf to the grip.
    ''' </summary>
    Private _isCollapsed As Boolean = False

    ''' <summary>
    ''' Supplies a slot's image per tool kind; it may be left Nothing, in which case slots get no
    ''' image.
    ''' </summary>
    Public Property IconProvider As Func(Of OMRToolboxShelfToolKind, Image)

    ''' <summary>
    ''' Raised with the slot's tool kind and the screen pointer position when an occupied slot is
    ''' pressed with the left button; the shelf does not clear that slot itself.
    ''' </summary>
    Public Event RestoreDragRequested(sender As Object, e As OMRToolboxShelfRestoreEventArgs)
    Public Event ToggleAllRequested(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Builds the child controls, wires handlers, creates the default slots and computes the
    ''' initial horizontal size; the host and the saved state are applied later by Attach.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint,
                 True)

        ' Automatic scaling is off because every size is derived from ScaleLogical instead.
        AutoScaleMode = AutoScaleMode.None
        BackColor = ShelfBackColor
        Margin = Padding.Empty
        Padding = New Padding(ScaleLogical(OuterPaddingLogical))
        TabStop = False

        _grip = New OMRToolboxShelfGrip With {
            .Name = "ToolboxShelfGrip",
            .Cursor = Cursors.SizeAll,
            .TabStop = False
        }

        _itemsHost = New FlowLayoutPanel With {
            .Name = "ToolboxShelfItemsHost",
            .BackColor = ShelfBackColor,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .WrapContents = False,
            .AutoScroll = False,
            .TabStop = False
        }

        _toggleAllButton = New OMRToolboxShelfToggleButton With {
            .Name = "ToolboxShelfToggleAll",
            .Cursor = Cursors.Hand,
            .TabStop = False
        }

        _slotAdjustHost = New Panel With {
            .Name = "ToolboxShelfSlotAdjustHost",
            .BackColor = ShelfBackColor,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .TabStop = False
        }

        _minusButton = New OMRToolboxShelfMinusButton With {
            .Name = "ToolboxShelfRemoveEmptySlot",
            .Cursor = Cursors.Hand,
            .TabStop = False
        }

        _plusButton = New OMRToolboxShelfPlusButton With {
            .Name = "ToolboxShelfAddSlot",
            .Cursor = Cursors.Hand,
            .TabStop = False
        }

        ' The minus and plus buttons share one panel so the flow layout treats them as a single
        ' item after the slots.
        _slotAdjustHost.Controls.Add(_minusButton)
        _slotAdjustHost.Controls.Add(_plusButton)

        ' These English texts act as fallbacks; ApplyLocalizedToolTips later replaces them with
        ' translations keyed on each control's Name.
        _toolTip = New ToolTip With {
            .AutomaticDelay = 250,
            .InitialDelay = 250,
            .ReshowDelay = 100,
            .AutoPopDelay = 5000,
            .ShowAlways = True
        }

        Controls.Add(_itemsHost)
        Controls.Add(_grip)

        AddHandler _grip.MouseDown,
                   AddressOf Grip_MouseDown
        AddHandler _grip.MouseMove,
                   AddressOf Grip_MouseMove
        AddHandler _grip.MouseUp,
                   AddressOf Grip_MouseUp
        AddHandler _grip.MouseCaptureChanged,
                   AddressOf Grip_MouseCaptureChanged
        AddHandler _grip.MouseDoubleClick,
                   AddressOf Grip_MouseDoubleClick
        AddHandler _toggleAllButton.Click,
                   AddressOf ToggleAllButton_Click
        AddHandler _minusButton.Click,
                   AddressOf MinusButton_Click
        AddHandler _plusButton.Click,
                   AddressOf PlusButton_Click

        _toolTip.SetToolTip(_grip,
                            "Drag to move. Double-click to collapse or expand.")
        _toolTip.SetToolTip(_toggleAllButton,
                            "Park all toolboxes")
        _toolTip.SetToolTip(_minusButton,
                            "Remove one empty toolbox container")
        _toolTip.SetToolTip(_plusButton,
                            "Add another toolbox container")

        ' Slots are created before the toggle button and adjust panel are added, so AddOneSlot
        ' finds neither and simply appends; the resulting flow order is slots, toggle button,
        ' adjust panel.
        EnsureSlotCount(DefaultSlotCount)
        _itemsHost.Controls.Add(_toggleAllButton)
        _itemsHost.Controls.Add(_slotAdjustHost)
        UpdateSlotAdjustmentButtonsState()

        _settingsFilePath = OMRUserStorage.IniPath("omr_toolbox_shelf.ini")

        ' Gives the shelf its initial size; LoadState may later change orientation, collapse and
        ' location.
        ApplyOrientation(OMRToolboxShelfOrientation.Horizontal)
    End Sub

    ''' <summary>
    ''' Can be called again after a language change; it reapplies translations across the whole
    ''' control tree.
    ''' </summary>
    Public Sub ApplyLocalizedToolTips()
        If IsDisposed Then
            Return
        End If

        ApplyLocalizedToolTipsToControls(Controls)
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first, so slots inside the items host and buttons inside the adjust
    ''' panel are reached through recursion. Each named control uses key "ToolTips." plus its Name,
    ''' e.g. the minus button looks up "ToolTips.ToolboxShelfRemoveEmptySlot", with its current
    ''' tooltip, or else its AccessibleName, as the fallback.
    ''' </summary>
    Private Sub ApplyLocalizedToolTipsToControls(controls As Control.ControlCollection)
        For Each childControl As Control In controls
            If Not String.IsNullOrWhiteSpace(childControl.Name) Then
                Dim existingToolTip =
                    _toolTip.GetToolTip(childControl)
                Dim translationKey =
                    "ToolTips." & childControl.Name
                Dim fallbackText =
                    If(String.IsNullOrWhiteSpace(existingToolTip),
                       childControl.AccessibleName,
                       existingToolTip)

                ' All slots share one key whatever their number, so ToolboxShelfSlot1 and
                ' ToolboxShelfSlot7 get the same text.
                If childControl.Name.StartsWith("ToolboxShelfSlot",
                                                StringComparison.OrdinalIgnoreCase) Then
                    translationKey =
                        "ToolTips.ToolboxShelfDrop"
                    fallbackText =
                        "Drop a toolbox here"
                End If

                ' The toggle button's tooltip follows its parked or restore state.
                If childControl Is _toggleAllButton AndAlso
                   _toggleAllButton.AllToolboxesParked Then
                    translationKey =
                        "ToolTips.ToolboxShelfRestoreAll"
                    fallbackText =
                        "Restore all toolboxes"
                End If

                _toolTip.SetToolTip(childControl,
                                    OMRLanguageBridge.T(translationKey,
                                                        fallbackText))
            End If

            ' Unnamed controls are skipped themselves, but their children are still visited.
            If childControl.Controls.Count > 0 Then
                ApplyLocalizedToolTipsToControls(childControl.Controls)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Can be called more than once: the previous host's Resize handler is removed first so no host
    ''' drives the shelf twice, and the shelf is moved into the new host if it isn't already there.
    ''' </summary>
    Public Sub Attach(hostControl As Control,
                      defaultFloatingLocation As Point)
        If hostControl Is Nothing Then
            Throw New ArgumentNullException(NameOf(hostControl))
        End If

        If _hostControl IsNot Nothing Then
            RemoveHandler _hostControl.Resize,
                          AddressOf HostControl_Resize
        End If

        _hostControl = hostControl
        ' The given location is the fallback LoadState uses when there is no file or no
        ' FloatingX/FloatingY keys.
        _floatingLocation = defaultFloatingLocation

        If Parent IsNot hostControl Then
            If Parent IsNot Nothing Then
                Parent.Controls.Remove(Me)
            End If

            hostControl.Controls.Add(Me)
        End If

        AddHandler _hostControl.Resize,
                   AddressOf HostControl_Resize

        ' LoadState runs after the host is known because clamping and docking need the host's
        ' client size.
        LoadState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Linear scan; called with None it reports whether any slot is empty.
    ''' </summary>
    Public Function ContainsToolbox(toolKind As OMRToolboxShelfToolKind) As Boolean
        For Each slot In _slots
            If slot.ToolKind = toolKind Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Parks without a drop point. An already parked kind succeeds with no change and no save;
    ''' otherwise the first empty slot from the left is used, then a new slot if fewer than ten
    ''' exist. Example: with ten occupied slots and a new kind it returns False.
    ''' </summary>
    Public Function TryParkToolboxAutomatically(toolKind As OMRToolboxShelfToolKind) As Boolean
        If toolKind = OMRToolboxShelfToolKind.None Then
            Return False
        End If

        If Not Visible OrElse IsDisposed Then
            Return False
        End If

        If ContainsToolbox(toolKind) Then
            Return True
        End If

        Dim targetSlot As OMRToolboxShelfSlot = Nothing

        For Each slot In _slots
            If slot.ToolKind = OMRToolboxShelfToolKind.None Then
                targetSlot = slot
                Exit For
            End If
        Next

        If targetSlot Is Nothing AndAlso _slots.Count < MaximumSlotCount Then
            targetSlot =
                AddOneSlot()
        End If

        If targetSlot Is Nothing Then
            Return False
        End If

        targetSlot.SetToolbox(toolKind,
                              ResolveIcon(toolKind))
        ' Reapplying the orientation resizes the shelf, which matters when AddOneSlot just grew
        ' it.
        ApplyOrientation(_orientation)
        UpdateSlotAdjustmentButtonsState()
        SaveState()
        BringToFront()

        Return True
    End Function

    ''' <summary>
    ''' Only the visual state and the English tooltip change here; ApplyLocalizedToolTips reads the
    ''' same flag to choose the restore or park translation.
    ''' </summary>
    Public Sub SetAllToolboxesParkedState(allParked As Boolean)
        _toggleAllButton.AllToolboxesParked =
            allParked
        _toolTip.SetToolTip(_toggleAllButton,
                            If(allParked,
                               "Restore all toolboxes",
                               "Park all toolboxes"))
    End Sub

    ''' <summary>
    ''' Parks at a drop point in screen coordinates. Dropping on the plus button creates a slot,
    ''' dropping on a slot holding another kind is refused, and dropping on the kind's own slot
    ''' succeeds. Other slots holding the same kind are cleared, so the call moves the kind rather
    ''' than copying it.
    ''' </summary>
    Public Function TryParkToolbox(toolKind As OMRToolboxShelfToolKind,
                                   mouseScreenPoint As Point) As Boolean
        If toolKind = OMRToolboxShelfToolKind.None Then
            Return False
        End If

        If Not Visible OrElse IsDisposed Then
            Return False
        End If

        ' Hit testing needs the slot to be visible; while collapsed the items host is hidden, so
        ' neither slots nor the plus button match and the call returns False.
        Dim targetSlot = FindSlotAtScreenPoint(mouseScreenPoint)

        If targetSlot Is Nothing AndAlso
           IsPointInsideControl(_plusButton,
                                mouseScreenPoint) AndAlso
           _slots.Count < MaximumSlotCount Then
            targetSlot =
                AddOneSlot()
        End If

        If targetSlot Is Nothing Then
            Return False
        End If

        If targetSlot.ToolKind <> OMRToolboxShelfToolKind.None AndAlso
           targetSlot.ToolKind <> toolKind Then
            Return False
        End If

        For Each slot In _slots
            If slot IsNot targetSlot AndAlso
               slot.ToolKind = toolKind Then
                slot.SetToolbox(OMRToolboxShelfToolKind.None,
                                Nothing)
            End If
        Next

        targetSlot.SetToolbox(toolKind,
                              ResolveIcon(toolKind))
        ApplyOrientation(_orientation)
        UpdateSlotAdjustmentButtonsState()
        SaveState()
        BringToFront()

        Return True
    End Function

    ''' <summary>
    ''' Clears every slot holding the kind; the slot count doesn't change, so no relayout is done,
    ''' only button states, a save and a repaint.
    ''' </summary>
    Public Sub UnparkToolbox(toolKind As OMRToolboxShelfToolKind)
        For Each slot In _slots
            If slot.ToolKind = toolKind Then
                slot.SetToolbox(OMRToolboxShelfToolKind.None,
                                Nothing)
            End If
        Next

        UpdateSlotAdjustmentButtonsState()
        SaveState()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Applies the file in a fixed order (collapse flag, slot count, slot contents, then dock or
    ''' floating placement) because placement depends on the size the earlier steps produce.
    ''' </summary>
    Private Sub LoadState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) OrElse
           Not File.Exists(_settingsFilePath) Then
            Location = ConstrainLocation(_floatingLocation)
            Return
        End If

        Try
            Dim settings = ReadSettings(_settingsFilePath)
            ' Each value starts from a default and a missing key keeps it, but TryParse writes 0
            ' (or False) when the text doesn't parse, so a malformed entry acts as 0 rather than
            ' the default.
            Dim dockPositionValue =
                0
            Dim orientationValue =
                0
            Dim floatingX =
                _floatingLocation.X
            Dim floatingY =
                _floatingLocation.Y
            Dim slotCount =
                DefaultSlotCount
            Dim isCollapsed =
                False

            If settings.ContainsKey("DockPosition") Then
                Integer.TryParse(settings("DockPosition"),
                                 dockPositionValue)
            End If

            If settings.ContainsKey("Orientation") Then
                Integer.TryParse(settings("Orientation"),
                                 orientationValue)
            End If

            If settings.ContainsKey("FloatingX") Then
                Integer.TryParse(settings("FloatingX"),
                                 floatingX)
            End If

            If settings.ContainsKey("FloatingY") Then
                Integer.TryParse(settings("FloatingY"),
                                 floatingY)
            End If

            If settings.ContainsKey("SlotCount") Then
                Integer.TryParse(settings("SlotCount"),
                                 slotCount)
            End If

            If settings.ContainsKey("Collapsed") Then
                Boolean.TryParse(settings("Collapsed"),
                                 isCollapsed)
            End If

            _isCollapsed =
                isCollapsed

            ' Clamped to 0..10, e.g. SlotCount=25 gives ten slots and -3 gives none.
            slotCount =
                Math.Max(0,
                         Math.Min(MaximumSlotCount,
                                  slotCount))
            AdjustSlotCountForLoad(slotCount)

            ' Reads keys Slot1..SlotN for the current count; a missing key or an undefined number
            ' leaves value 0 in that slot.
            For index = 0 To _slots.Count - 1
                Dim toolKindText = "Slot" & (index + 1).ToString()
                Dim toolKindValue =
                    0

                If settings.ContainsKey(toolKindText) Then
                    Integer.TryParse(settings(toolKindText),
                                     toolKindValue)
                End If

                If Not [Enum].IsDefined(GetType(OMRToolboxShelfToolKind),
                                        toolKindValue) Then
                    toolKindValue = 0
                End If

                Dim toolKind = CType(toolKindValue,
                                     OMRToolboxShelfToolKind)
                _slots(index).SetToolbox(toolKind,
                                         ResolveIcon(toolKind))
            Next

            UpdateSlotAdjustmentButtonsState()

            ' Undefined numbers fall back to enum value 0 instead of being cast through unchanged.
            If Not [Enum].IsDefined(GetType(OMRToolboxShelfDockPosition),
                                    dockPositionValue) Then
                dockPositionValue = 0
            End If

            If Not [Enum].IsDefined(GetType(OMRToolboxShelfOrientation),
                                    orientationValue) Then
                orientationValue = 0
            End If

            _floatingLocation =
                New Point(floatingX,
                          floatingY)
            _dockPosition =
                CType(dockPositionValue,
                      OMRToolboxShelfDockPosition)

            ' A docked shelf ignores the saved orientation, since ApplyDockPosition derives it
            ' from the edge.
            If _dockPosition = OMRToolboxShelfDockPosition.Floating Then
                ApplyOrientation(CType(orientationValue,
                                       OMRToolboxShelfOrientation))
                Location = ConstrainLocation(_floatingLocation)
            Else
                ApplyDockPosition(_dockPosition)
            End If
        Catch ex As IOException
            ' Reached only for I/O and access failures: the shelf falls back to a horizontal
            ' floating layout at the current floating location, and anything applied before the
            ' failure is kept.
            _dockPosition =
                OMRToolboxShelfDockPosition.Floating
            ApplyOrientation(OMRToolboxShelfOrientation.Horizontal)
            Location = ConstrainLocation(_floatingLocation)
        Catch ex As UnauthorizedAccessException
            _dockPosition =
                OMRToolboxShelfDockPosition.Floating
            ApplyOrientation(OMRToolboxShelfOrientation.Horizontal)
            Location = ConstrainLocation(_floatingLocation)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file each time in the format ReadSettings parses; Collapsed is written as
    ''' True or False, which Boolean.TryParse reads back.
    ''' </summary>
    Public Sub SaveState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) Then
            Return
        End If

        ' While floating, the live Location is the position to persist; while docked, the last
        ' floating spot is saved instead.
        If _dockPosition = OMRToolboxShelfDockPosition.Floating Then
            _floatingLocation =
                Location
        End If

        Try
            Dim directoryName =
                Path.GetDirectoryName(_settingsFilePath)

            ' The directory is created on demand so the first save into a fresh location doesn't
            ' fail.
            If Not String.IsNullOrWhiteSpace(directoryName) Then
                Directory.CreateDirectory(directoryName)
            End If

            Dim lines As New List(Of String) From {
                "[ToolboxShelf]",
                "DockPosition=" & CInt(_dockPosition).ToString(),
                "Orientation=" & CInt(_orientation).ToString(),
                "FloatingX=" & _floatingLocation.X.ToString(),
                "FloatingY=" & _floatingLocation.Y.ToString(),
                "SlotCount=" & _slots.Count.ToString(),
                "Collapsed=" & _isCollapsed.ToString()
            }

            For index = 0 To _slots.Count - 1
                lines.Add("Slot" &
                          (index + 1).ToString() &
                          "=" &
                          CInt(_slots(index).ToolKind).ToString())
            Next

            ' A failed write is silently ignored, so the shelf keeps working with its state
            ' unsaved.
            File.WriteAllLines(_settingsFilePath,
                               lines.ToArray())
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' The shelf parks or restores nothing itself here; it only raises the request.
    ''' </summary>
    Private Sub ToggleAllButton_Click(sender As Object,
                                      e As EventArgs)
        RaiseEvent ToggleAllRequested(Me,
                                      EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' When no slot is empty nothing is removed, and the button states are refreshed so the minus
    ''' button shows as disabled.
    ''' </summary>
    Private Sub MinusButton_Click(sender As Object,
                                  e As EventArgs)
        If Not RemoveOneEmptySlot() Then
            UpdateSlotAdjustmentButtonsState()
            Return
        End If

        ApplyOrientation(_orientation)
        UpdateSlotAdjustmentButtonsState()
        SaveState()
    End Sub

    ''' <summary>
    ''' Removes only the rightmost empty slot, e.g. [A, empty, B, empty] loses index 3. The handler
    ''' is detached before disposal, and names are renumbered so they stay ToolboxShelfSlot1..N.
    ''' </summary>
    Private Function RemoveOneEmptySlot() As Boolean
        For index = _slots.Count - 1 To 0 Step -1
            Dim slot = _slots(index)

            If slot.ToolKind = OMRToolboxShelfToolKind.None Then
                RemoveHandler slot.MouseDown,
                              AddressOf ShelfSlot_MouseDown
                _itemsHost.Controls.Remove(slot)
                _slots.RemoveAt(index)
                slot.Dispose()
                RenumberShelfSlots()
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub RenumberShelfSlots()
        For index = 0 To _slots.Count - 1
            _slots(index).Name =
                "ToolboxShelfSlot" & (index + 1).ToString()
        Next
    End Sub

    ''' <summary>
    ''' Minus is enabled when at least one slot is empty; plus while fewer than ten slots exist.
    ''' </summary>
    Private Sub UpdateSlotAdjustmentButtonsState()
        Dim hasEmptySlot =
            False

        For Each slot In _slots
            If slot.ToolKind = OMRToolboxShelfToolKind.None Then
                hasEmptySlot = True
                Exit For
            End If
        Next

        _minusButton.Enabled =
            hasEmptySlot
        _plusButton.Enabled =
            _slots.Count < MaximumSlotCount
        _minusButton.Invalidate()
        _plusButton.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns without change once ten slots exist, whatever the button's enabled state.
    ''' </summary>
    Private Sub PlusButton_Click(sender As Object,
                                 e As EventArgs)
        If _slots.Count >= MaximumSlotCount Then
            Return
        End If

        AddOneSlot()
        ApplyOrientation(_orientation)
        UpdateSlotAdjustmentButtonsState()
        SaveState()
    End Sub

    ''' <summary>
    ''' Creates a slot named after its 1-based position and inserts it just before the toggle
    ''' button, or before the adjust panel if the toggle button is absent, so new slots line up
    ''' after existing ones. The slot is returned so parking code can fill it.
    ''' </summary>
    Private Function AddOneSlot() As OMRToolboxShelfSlot
        Dim slot As New OMRToolboxShelfSlot With {
            .Name = "ToolboxShelfSlot" & (_slots.Count + 1).ToString(),
            .Cursor = Cursors.Hand,
            .TabStop = False
        }

        AddHandler slot.MouseDown,
                   AddressOf ShelfSlot_MouseDown
        _slots.Add(slot)

        ' Indexes are read before Add, which appends the slot at the end; SetChildIndex then moves
        ' it into place and pushes the toggle button one step right. Example: slots at 0..3 and
        ' toggle at 4; the new slot goes to 4 and the toggle moves to 5.
        Dim buttonIndex =
            _itemsHost.Controls.IndexOf(_toggleAllButton)
        Dim slotPanelIndex =
            _itemsHost.Controls.IndexOf(_slotAdjustHost)

        _itemsHost.Controls.Add(slot)

        If buttonIndex >= 0 Then
            _itemsHost.Controls.SetChildIndex(slot,
                                              Math.Max(0,
                                                       buttonIndex))
        ElseIf slotPanelIndex >= 0 Then
            _itemsHost.Controls.SetChildIndex(slot,
                                              Math.Max(0,
                                                       slotPanelIndex))
        End If

        _toolTip.SetToolTip(slot,
                            "Drop a toolbox here")

        Return slot
    End Function

    ''' <summary>
    ''' Only grows the list; it never removes slots.
    ''' </summary>
    Private Sub EnsureSlotCount(requiredCount As Integer)
        Dim targetCount =
            Math.Max(0,
                     Math.Min(MaximumSlotCount,
                              requiredCount))

        While _slots.Count < targetCount
            AddOneSlot()
        End While

        UpdateSlotAdjustmentButtonsState()
    End Sub

    ''' <summary>
    ''' Grows or shrinks to the clamped count; shrinking drops slots from the end whatever they
    ''' hold, since LoadState then overwrites every slot's contents from the file.
    ''' </summary>
    Private Sub AdjustSlotCountForLoad(requiredCount As Integer)
        Dim targetCount =
            Math.Max(0,
                     Math.Min(MaximumSlotCount,
                              requiredCount))

        While _slots.Count < targetCount
            AddOneSlot()
        End While

        While _slots.Count > targetCount
            Dim slotIndex =
                _slots.Count - 1
            Dim slot =
                _slots(slotIndex)

            RemoveHandler slot.MouseDown,
                          AddressOf ShelfSlot_MouseDown
            _itemsHost.Controls.Remove(slot)
            _slots.RemoveAt(slotIndex)
            slot.Dispose()
        End While

        RenumberShelfSlots()
        UpdateSlotAdjustmentButtonsState()
    End Sub

    ''' <summary>
    ''' Ignores non-left buttons and empty slots; for an occupied slot it reports a restore drag
    ''' with the pointer's screen position.
    ''' </summary>
    Private Sub ShelfSlot_MouseDown(sender As Object,
                                    e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim slot = TryCast(sender,
                           OMRToolboxShelfSlot)

        If slot Is Nothing OrElse
           slot.ToolKind = OMRToolboxShelfToolKind.None Then
            Return
        End If

        RaiseEvent RestoreDragRequested(Me,
                                        New OMRToolboxShelfRestoreEventArgs(slot.ToolKind,
                                                                            MousePosition))
    End Sub

    ''' <summary>
    ''' A double-click arrives after the MouseDown that started a drag, so drag state and capture
    ''' are reset first to keep the release from committing a move. The collapse flag then flips,
    ''' the size is recomputed, and the shelf is re-clamped or re-snapped because its size changed.
    ''' </summary>
    Private Sub Grip_MouseDoubleClick(sender As Object,
                                      e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        _isDragging = False
        _dragMoved = False
        _candidateDockPosition = OMRToolboxShelfDockPosition.Floating

        ' Releasing capture raises MouseCaptureChanged, which finds _isDragging already False and
        ' does nothing.
        If _grip.Capture Then
            _grip.Capture = False
        End If

        _isCollapsed =
            Not _isCollapsed
        ApplyOrientation(_orientation)

        If _dockPosition = OMRToolboxShelfDockPosition.Floating Then
            Location = ConstrainLocation(Location)
            _floatingLocation =
                Location
        Else
            Location = CalculateDockLocation(_dockPosition,
                                             Location)
        End If

        SaveState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Starts a possible drag; capturing the mouse keeps MouseMove and MouseUp coming to the grip
    ''' even when the pointer leaves it.
    ''' </summary>
    Private Sub Grip_MouseDown(sender As Object,
                               e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse
           _hostControl Is Nothing OrElse
           _hostControl.IsDisposed Then
            Return
        End If

        _isDragging =
            True
        _dragMoved =
            False
        _candidateDockPosition =
            OMRToolboxShelfDockPosition.Floating
        _dragStartScreen =
            MousePosition
        ' Grab point in shelf client coordinates, e.g. a press at (6, 10) inside the shelf keeps
        ' that point under the pointer during the move.
        _dragOffset =
            PointToClient(MousePosition)

        If _dockPosition = OMRToolboxShelfDockPosition.Floating Then
            _floatingLocation =
                Location
        End If

        _grip.Capture =
            True

        BringToFront()
    End Sub

    ''' <summary>
    ''' Ignores jitter until the pointer has moved 3 pixels in Manhattan distance, e.g. (+2, +1)
    ''' counts as 3 and starts the move. Once moving, a docked shelf is treated as floating so it
    ''' can leave its edge.
    ''' </summary>
    Private Sub Grip_MouseMove(sender As Object,
                               e As MouseEventArgs)
        If Not _isDragging OrElse
           _hostControl Is Nothing OrElse
           _hostControl.IsDisposed Then
            Return
        End If

        Dim currentScreenPosition =
            MousePosition

        If Not _dragMoved Then
            Dim movementDistance =
                Math.Abs(currentScreenPosition.X - _dragStartScreen.X) +
                Math.Abs(currentScreenPosition.Y - _dragStartScreen.Y)

            If movementDistance < 3 Then
                Return
            End If

            _dragMoved =
                True

            If _dockPosition <> OMRToolboxShelfDockPosition.Floating Then
                _dockPosition =
                    OMRToolboxShelfDockPosition.Floating
            End If
        End If

        ' Pointer in host client coordinates; the shelf's Location is in the same space because
        ' Attach makes the host its parent.
        Dim mouseClient =
            _hostControl.PointToClient(currentScreenPosition)

        ' Orientation follows the candidate edge before the location is computed, so the dock
        ' position uses the new width and height.
        _candidateDockPosition =
            DetectDockCandidate(mouseClient)

        Select Case _candidateDockPosition
            Case OMRToolboxShelfDockPosition.Top,
                 OMRToolboxShelfDockPosition.Bottom
                ApplyOrientation(OMRToolboxShelfOrientation.Horizontal)
            Case OMRToolboxShelfDockPosition.Left,
                 OMRToolboxShelfDockPosition.Right
                ApplyOrientation(OMRToolboxShelfOrientation.Vertical)
        End Select

        Dim proposedLocation =
            New Point(mouseClient.X - _dragOffset.X,
                      mouseClient.Y - _dragOffset.Y)

        ' Floating moves are clamped into the host and remembered; snapping moves go through the
        ' edge rule, which pins one axis.
        If _candidateDockPosition = OMRToolboxShelfDockPosition.Floating Then
            Location = ConstrainLocation(proposedLocation)
            _floatingLocation =
                Location
        Else
            Location = CalculateDockLocation(_candidateDockPosition,
                                             proposedLocation)
        End If

        BringToFront()
    End Sub

    Private Sub Grip_MouseUp(sender As Object,
                             e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        FinishShelfDrag()
    End Sub

    ''' <summary>
    ''' Covers capture lost without a mouse-up by committing the drag the same way.
    ''' </summary>
    Private Sub Grip_MouseCaptureChanged(sender As Object,
                                         e As EventArgs)
        If _isDragging AndAlso Not _grip.Capture Then
            FinishShelfDrag()
        End If
    End Sub

    ''' <summary>
    ''' Runs once per drag: _isDragging is cleared before capture is released so the resulting
    ''' MouseCaptureChanged doesn't re-enter. A press without movement changes nothing; otherwise
    ''' the candidate edge is committed, or the floating spot is clamped and stored, and then the
    ''' state is saved.
    ''' </summary>
    Private Sub FinishShelfDrag()
        If Not _isDragging Then
            Return
        End If

        _isDragging = False

        If _grip.Capture Then
            _grip.Capture = False
        End If

        If Not _dragMoved Then
            _candidateDockPosition =
                OMRToolboxShelfDockPosition.Floating
            BringToFront()
            Return
        End If

        If _candidateDockPosition = OMRToolboxShelfDockPosition.Floating Then
            _dockPosition =
                OMRToolboxShelfDockPosition.Floating
            _floatingLocation =
                ConstrainLocation(Location)
            Location = _floatingLocation
        Else
            ApplyDockPosition(_candidateDockPosition)
        End If

        _candidateDockPosition =
            OMRToolboxShelfDockPosition.Floating
        SaveState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Measures the pointer's distance to each host edge, e.g. in an 800x600 host with the pointer
    ''' at (20, 590) and snap 34: Left 20, Right 780, Top 590, Bottom 10, so Bottom wins. Absolute
    ''' values let a pointer just outside the host still snap. An equal distance found later doesn't
    ''' replace the current pick.
    ''' </summary>
    Private Function DetectDockCandidate(mouseClient As Point) As OMRToolboxShelfDockPosition
        If _hostControl Is Nothing Then
            Return OMRToolboxShelfDockPosition.Floating
        End If

        Dim snapDistance =
            ScaleLogical(SnapLogicalDistance)
        Dim candidates As New Dictionary(Of OMRToolboxShelfDockPosition,
                                         Integer) From {
            {OMRToolboxShelfDockPosition.Left,
             Math.Abs(mouseClient.X)},
            {OMRToolboxShelfDockPosition.Right,
             Math.Abs(_hostControl.ClientSize.Width - mouseClient.X)},
            {OMRToolboxShelfDockPosition.Top,
             Math.Abs(mouseClient.Y)},
            {OMRToolboxShelfDockPosition.Bottom,
             Math.Abs(_hostControl.ClientSize.Height - mouseClient.Y)}
        }
        Dim selectedPosition =
            OMRToolboxShelfDockPosition.Floating
        Dim selectedDistance =
            Integer.MaxValue

        For Each candidate In candidates
            If candidate.Value <= snapDistance AndAlso
               candidate.Value < selectedDistance Then
                selectedDistance =
                    candidate.Value
                selectedPosition =
                    candidate.Key
            End If
        Next

        Return selectedPosition
    End Function

    ''' <summary>
    ''' Commits a dock edge, sets the matching orientation, then snaps; any non-edge value is stored
    ''' as Floating and the location is left unchanged.
    ''' </summary>
    Private Sub ApplyDockPosition(dockPositionValue As OMRToolboxShelfDockPosition)
        If _hostControl Is Nothing OrElse
           _hostControl.IsDisposed Then
            Return
        End If

        _dockPosition =
            dockPositionValue

        Select Case _dockPosition
            Case OMRToolboxShelfDockPosition.Top,
                 OMRToolboxShelfDockPosition.Bottom
                ApplyOrientation(OMRToolboxShelfOrientation.Horizontal)
            Case OMRToolboxShelfDockPosition.Left,
                 OMRToolboxShelfDockPosition.Right
                ApplyOrientation(OMRToolboxShelfOrientation.Vertical)
            Case Else
                _dockPosition =
                    OMRToolboxShelfDockPosition.Floating
                Return
        End Select

        Location = CalculateDockLocation(_dockPosition,
                                         Location)
        BringToFront()
    End Sub

    ''' <summary>
    ''' Pins the axis facing the edge at the dock gap and clamps the other axis into the host.
    ''' Example: host 800x600, shelf 272x46, gap 4 gives maximumX 528 and maximumY 554, so Bottom
    ''' yields Y 550 and Right yields X 524. When the shelf is larger than the host, the maximums
    ''' are 0 and the edge offsets collapse to 0.
    ''' </summary>
    Private Function CalculateDockLocation(dockPositionValue As OMRToolboxShelfDockPosition,
                                           proposedLocation As Point) As Point
        If _hostControl Is Nothing Then
            Return proposedLocation
        End If

        Dim dockGap =
            ScaleLogical(DockLogicalGap)
        Dim maximumX =
            Math.Max(0,
                     _hostControl.ClientSize.Width -
                     Width)
        Dim maximumY =
            Math.Max(0,
                     _hostControl.ClientSize.Height -
                     Height)

        Select Case dockPositionValue
            Case OMRToolboxShelfDockPosition.Top
                Return New Point(Math.Max(0,
                                          Math.Min(maximumX,
                                                   proposedLocation.X)),
                                 Math.Min(maximumY,
                                          dockGap))

            Case OMRToolboxShelfDockPosition.Bottom
                Return New Point(Math.Max(0,
                                          Math.Min(maximumX,
                                                   proposedLocation.X)),
                                 Math.Max(0,
                                          maximumY -
                                          dockGap))

            Case OMRToolboxShelfDockPosition.Left
                Return New Point(Math.Min(maximumX,
                                          dockGap),
                                 Math.Max(0,
                                          Math.Min(maximumY,
                                                   proposedLocation.Y)))

            Case OMRToolboxShelfDockPosition.Right
                Return New Point(Math.Max(0,
                                          maximumX -
                                          dockGap),
                                 Math.Max(0,
                                          Math.Min(maximumY,
                                                   proposedLocation.Y)))
        End Select

        ' Floating and unknown values fall back to plain clamping.
        Return ConstrainLocation(proposedLocation)
    End Function

    ''' <summary>
    ''' Ignored during a drag so the live position isn't overwritten; otherwise a floating shelf is
    ''' clamped back inside the resized host and a docked one re-snaps to its edge.
    ''' </summary>
    Private Sub HostControl_Resize(sender As Object,
                                   e As EventArgs)
        If _isDragging Then
            Return
        End If

        If _dockPosition = OMRToolboxShelfDockPosition.Floating Then
            Location = ConstrainLocation(Location)
            _floatingLocation =
                Location
        Else
            ApplyDockPosition(_dockPosition)
        End If

        BringToFront()
    End Sub

    ''' <summary>
    ''' Sets size, margins and child geometry for the given orientation and the current collapse
    ''' flag. The grip runs along the shelf's short side: a horizontal shelf gets a vertical grip on
    ''' its left, and a vertical shelf gets a horizontal grip on top.
    ''' </summary>
    Private Sub ApplyOrientation(newOrientation As OMRToolboxShelfOrientation)
        _orientation =
            newOrientation

        Dim outerPadding =
            ScaleLogical(OuterPaddingLogical)
        Dim gripThickness =
            ScaleLogical(GripLogicalThickness)
        Dim slotSize =
            ScaleLogical(SlotLogicalSize)
        Dim slotGap =
            ScaleLogical(SlotLogicalGap)
        Dim plusWidth =
            ScaleLogical(PlusLogicalWidth)
        Dim adjustmentWidth =
            plusWidth * 2

        Padding =
            New Padding(outerPadding)

        ' Each item gets half the gap on every side, so neighbours sit one full gap apart.
        For Each slot In _slots
            slot.Size =
                New Size(slotSize,
                         slotSize)
            slot.Margin =
                New Padding(slotGap \ 2)
        Next

        _toggleAllButton.Size =
            New Size(slotSize,
                     slotSize)
        _toggleAllButton.Margin =
            New Padding(slotGap \ 2)
        _slotAdjustHost.Margin =
            New Padding(slotGap \ 2)
        _minusButton.Margin =
            Padding.Empty
        _plusButton.Margin =
            Padding.Empty
        SuspendLayout()
        _itemsHost.Visible =
            Not _isCollapsed

        If _orientation = OMRToolboxShelfOrientation.Horizontal Then
            _itemsHost.FlowDirection =
                FlowDirection.LeftToRight
            _grip.GripOrientation =
                OMRToolboxShelfOrientation.Vertical

            _slotAdjustHost.Size =
                New Size(adjustmentWidth,
                         slotSize)

            ' The adjust panel is split into two halves, e.g. 60 pixels gives minus 30 and plus
            ' 30; with an odd width the plus side gets the extra pixel.
            Dim minusWidth =
                Math.Max(1,
                         adjustmentWidth \ 2)
            _minusButton.Location =
                Point.Empty
            _minusButton.Size =
                New Size(minusWidth,
                         slotSize)
            _plusButton.Location =
                New Point(minusWidth,
                          0)
            _plusButton.Size =
                New Size(Math.Max(1,
                                  adjustmentWidth -
                                  minusWidth),
                         slotSize)

            ' The slots and the toggle button each take slotSize + slotGap including margins, and
            ' the adjust panel adds its width plus slotGap. At 96 DPI with four slots: 5*38 + 60 +
            ' 4 = 254, so Width = 8 + 10 + 254 = 272 and Height = 8 + 34 + 4 = 46; collapsed,
            ' Width is 18.
            Dim itemsLength =
                (_slots.Count + 1) *
                (slotSize + slotGap) +
                adjustmentWidth +
                slotGap

            If _isCollapsed Then
                Width =
                    outerPadding * 2 +
                    gripThickness
                Height =
                    outerPadding * 2 +
                    slotSize +
                    slotGap
            Else
                Width =
                    outerPadding * 2 +
                    gripThickness +
                    itemsLength
                Height =
                    outerPadding * 2 +
                    slotSize +
                    slotGap
            End If

            _grip.Location =
                New Point(outerPadding,
                          outerPadding)
            _grip.Size =
                New Size(gripThickness,
                         Math.Max(1,
                                  Height - outerPadding * 2))
            _itemsHost.Location =
                New Point(outerPadding + gripThickness,
                          outerPadding)
            _itemsHost.Size =
                New Size(itemsLength,
                         slotSize + slotGap)
        Else
            _itemsHost.FlowDirection =
                FlowDirection.TopDown
            _grip.GripOrientation =
                OMRToolboxShelfOrientation.Horizontal

            _slotAdjustHost.Size =
                New Size(slotSize,
                         plusWidth)

            ' Vertically the panel is slotSize wide and plusWidth tall, split side by side, e.g.
            ' 34 gives 17 and 17.
            Dim minusHeight =
                Math.Max(1,
                         slotSize \ 2)
            _minusButton.Location =
                Point.Empty
            _minusButton.Size =
                New Size(minusHeight,
                         plusWidth)
            _plusButton.Location =
                New Point(minusHeight,
                          0)
            _plusButton.Size =
                New Size(Math.Max(1,
                                  slotSize - minusHeight),
                         plusWidth)

            ' Same count along the vertical axis using the panel's height: at 96 DPI with four
            ' slots, 5*38 + 30 + 4 = 224, so Height = 8 + 10 + 224 = 242 and Width = 46;
            ' collapsed, Height is 18.
            Dim itemsLength =
                (_slots.Count + 1) *
                (slotSize + slotGap) +
                plusWidth +
                slotGap

            If _isCollapsed Then
                Width =
                    outerPadding * 2 +
                    slotSize +
                    slotGap
                Height =
                    outerPadding * 2 +
                    gripThickness
            Else
                Width =
                    outerPadding * 2 +
                    slotSize +
                    slotGap
                Height =
                    outerPadding * 2 +
                    gripThickness +
                    itemsLength
            End If

            _grip.Location =
                New Point(outerPadding,
                          outerPadding)
            _grip.Size =
                New Size(Math.Max(1,
                                  Width - outerPadding * 2),
                         gripThickness)
            _itemsHost.Location =
                New Point(outerPadding,
                          outerPadding + gripThickness)
            _itemsHost.Size =
                New Size(slotSize + slotGap,
                         itemsLength)
        End If

        ' Layout resumes without forcing an immediate pass; Invalidate repaints the border at the
        ' new size.
        ResumeLayout(False)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Clamps into the host's client area, and pins to the top-left when the shelf is bigger than
    ''' the host. Example: host 800x600, shelf 272x46, proposed (700, -20) becomes (528, 0).
    ''' </summary>
    Private Function ConstrainLocation(proposed As Point) As Point
        If _hostControl Is Nothing Then
            Return proposed
        End If

        Dim maximumX =
            Math.Max(0,
                     _hostControl.ClientSize.Width -
                     Width)
        Dim maximumY =
            Math.Max(0,
                     _hostControl.ClientSize.Height -
                     Height)

        Return New Point(Math.Max(0,
                                  Math.Min(maximumX,
                                           proposed.X)),
                         Math.Max(0,
                                  Math.Min(maximumY,
                                           proposed.Y)))
    End Function

    ''' <summary>
    ''' Returns the first slot whose screen rectangle contains the point, or Nothing.
    ''' </summary>
    Private Function FindSlotAtScreenPoint(screenPoint As Point) As OMRToolboxShelfSlot
        For Each slot In _slots
            If IsPointInsideControl(slot,
                                    screenPoint) Then
                Return slot
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Disposed or hidden controls never match; WinForms also reports a control as not visible when
    ''' one of its parents is hidden.
    ''' </summary>
    Private Shared Function IsPointInsideControl(targetControl As Control,
                                                 screenPoint As Point) As Boolean
        If targetControl Is Nothing OrElse
           targetControl.IsDisposed OrElse
           Not targetControl.Visible Then
            Return False
        End If

        Return targetControl.RectangleToScreen(targetControl.ClientRectangle).
            Contains(screenPoint)
    End Function

    ''' <summary>
    ''' Empty slots and a missing provider yield Nothing, so the provider is never asked for None.
    ''' </summary>
    Private Function ResolveIcon(toolKind As OMRToolboxShelfToolKind) As Image
        If toolKind = OMRToolboxShelfToolKind.None OrElse
           IconProvider Is Nothing Then
            Return Nothing
        End If

        Return IconProvider(toolKind)
    End Function

    ''' <summary>
    ''' DPI is floored at 96 so sizes never shrink below their logical value, and every result is at
    ''' least 1. CInt rounds half to even: at 120 DPI, 34 becomes 42 (from 42.5), 10 becomes 12
    ''' (from 12.5) and 4 becomes 5.
    ''' </summary>
    Private Function ScaleLogical(value As Integer) As Integer
        Dim currentDpi =
            Math.Max(96,
                     DeviceDpiOf(Me))
        Return Math.Max(1,
                        CInt(value *
                             currentDpi /
                             96.0R))
    End Function

    ''' <summary>
    ''' Minimal INI reader: blank lines, ; and # comments and [section] headers are skipped, so keys
    ''' from every section merge, and lines with no = or starting with = are dropped. Keys are
    ''' case-insensitive, later duplicates win, and only the first = splits, e.g. " SlotCount = 6 "
    ''' gives key SlotCount and value 6.
    ''' </summary>
    Private Shared Function ReadSettings(filePath As String) As Dictionary(Of String,
                                                                               String)
        Dim result As New Dictionary(Of String,
                                        String)(StringComparer.OrdinalIgnoreCase)

        ' Read errors propagate to LoadState, which catches I/O and access failures.
        For Each rawLine In File.ReadAllLines(filePath)
            Dim line = rawLine.Trim()

            If line.Length = 0 OrElse
               line.StartsWith(";",
                               StringComparison.Ordinal) OrElse
               line.StartsWith("#",
                               StringComparison.Ordinal) Then
                Continue For
            End If

            If line.StartsWith("[",
                               StringComparison.Ordinal) AndAlso
               line.EndsWith("]",
                             StringComparison.Ordinal) Then
                Continue For
            End If

            Dim separatorIndex =
                line.IndexOf("="c)

            If separatorIndex <= 0 Then
                Continue For
            End If

            Dim key =
                line.Substring(0,
                               separatorIndex).Trim()
            Dim itemValue =
                line.Substring(separatorIndex + 1).Trim()

            result(key) = itemValue
        Next

        Return result
    End Function

    ''' <summary>
    ''' The rectangle is one pixel smaller than the client area because DrawRectangle with a 1-pixel
    ''' pen covers width plus one pixels, so this keeps the right and bottom edges visible.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim borderRectangle As New Rectangle(0,
                                             0,
                                             Math.Max(0,
                                                      ClientSize.Width - 1),
                                             Math.Max(0,
                                                      ClientSize.Height - 1))

        Using borderPen As New Pen(ShelfBorderColor,
                                   1.0F)
            e.Graphics.DrawRectangle(borderPen,
                                     borderRectangle)
        End Using
    End Sub

End Class
