' Shows a borderless floating window with an enlarged live view of the screen around the mouse
' cursor, using the Windows Magnification API. ShowMagnifier places the window, creates the native
' magnifier child inside the viewport panel on first use, applies the zoom transform and starts a
' timer; each tick re-centres the source rectangle on the cursor. The zoom track bar, viewport
' resizes and form resizes re-run parts of that chain: the transform, the native child size and
' the source rectangle. Title-bar dragging and eight edge and corner panels move or resize the
' form, raising MagnifierGeometryChanged on mouse up, and ApplySavedGeometry restores such bounds
' before the first show. User closing, Escape and the close button only hide the window; native
' resources are released when its handle is destroyed.
Option Strict On
Option Explicit On
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public NotInheritable Class FormOMRFloatingMagnifier
    Inherits Form

    ' ---------- NATIVE WINDOWS MAGNIFICATION API ----------

    <DllImport("Magnification.dll", SetLastError:=True)>
    Private Shared Function MagInitialize() As Boolean
    End Function

    ''' <summary>
    ''' Paired with MagInitialize and called only from OnHandleDestroyed, and only when
    ''' _magnifierRuntimeInitialized shows that initialization succeeded.
    ''' </summary>
    <DllImport("Magnification.dll", SetLastError:=True)>
    Private Shared Function MagUninitialize() As Boolean
    End Function

    ''' <summary>
    ''' The rectangle is in screen coordinates and passed by value; the native child shows that area
    ''' scaled by the current transform.
    ''' </summary>
    <DllImport("Magnification.dll", SetLastError:=True)>
    Private Shared Function MagSetWindowSource(hWnd As IntPtr, sourceRect As NativeRect) As Boolean
    End Function

    ''' <summary>
    ''' ByRef because the native function takes a pointer to the 3x3 matrix.
    ''' </summary>
    <DllImport("Magnification.dll", SetLastError:=True)>
    Private Shared Function MagSetWindowTransform(hWnd As IntPtr, ByRef transform As MagTransform) As Boolean
    End Function

    ''' <summary>
    ''' SizeParamIndex 2 tells the marshaller that the count argument gives the array length.
    ''' </summary>
    <DllImport("Magnification.dll", SetLastError:=True)>
    Private Shared Function MagSetWindowFilterList(
        hWnd As IntPtr,
        filterMode As Integer,
        count As Integer,
        <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> windowList As IntPtr()) As Boolean
    End Function

    ''' <summary>
    ''' Used only to create the child window of the "Magnifier" class, which is available once
    ''' MagInitialize has succeeded.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CreateWindowEx(
        extendedStyle As Integer,
        className As String,
        windowName As String,
        style As Integer,
        x As Integer,
        y As Integer,
        width As Integer,
        height As Integer,
        parentHandle As IntPtr,
        menuHandle As IntPtr,
        instanceHandle As IntPtr,
        parameter As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Fills the point with the cursor position in screen coordinates.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function GetCursorPos(ByRef point As NativePoint) As Boolean
    End Function

    ''' <summary>
    ''' Keeps the native child sized to the viewport panel whenever that panel changes size.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function MoveWindow(hWnd As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, repaint As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' A zero rectangle pointer invalidates the whole client area, so the child repaints with the
    ''' new source.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function InvalidateRect(hWnd As IntPtr, rect As IntPtr, eraseBackground As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Called with LWA_ALPHA and alpha 255 to make the layered form fully opaque.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetLayeredWindowAttributes(hWnd As IntPtr, colorKey As Integer, alpha As Byte, flags As Integer) As Boolean
    End Function

    ' ---------- CONSTANTS ----------

    Private Const MagnifierMinimumZoom As Integer = 1
    ''' <summary>
    ''' The zoom range is applied to the track bar and clamped again wherever the value is turned
    ''' into a transform or a source size.
    ''' </summary>
    Private Const MagnifierMaximumZoom As Integer = 10
    Private Const MagnifierDefaultZoom As Integer = 2
    ''' <summary>
    ''' 16 ms gives about 62 source updates per second (1000 / 16 = 62.5).
    ''' </summary>
    Private Const MagnifierRefreshIntervalMs As Integer = 16

    ''' <summary>
    ''' WS_CHILD, WS_VISIBLE and MS_SHOWMAGNIFIEDCURSOR build the native child's style;
    ''' WS_CLIPCHILDREN and WS_EX_LAYERED are added to the form in CreateParams.
    ''' </summary>
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const LWA_ALPHA As Integer = &H2
    ''' <summary>
    ''' Style bit for the magnifier class that draws the cursor inside the magnified picture.
    ''' </summary>
    Private Const MS_SHOWMAGNIFIEDCURSOR As Integer = &H1
    Private Const MW_FILTERMODE_EXCLUDE As Integer = 0
    Private Const MagnifierWindowClassName As String = "Magnifier"
    ''' <summary>
    ''' The default size lies inside the minimum and maximum, which are set on the form and repeated
    ''' in the clamps of ApplySavedGeometry and ApplyManualResizeBounds.
    ''' </summary>
    Private Const MagnifierDefaultWidth As Integer = 180
    Private Const MagnifierDefaultHeight As Integer = 155
    Private Const MagnifierMinimumWidth As Integer = 90
    Private Const MagnifierMinimumHeight As Integer = 78
    Private Const MagnifierMaximumWidth As Integer = 360
    Private Const MagnifierMaximumHeight As Integer = 310
    ''' <summary>
    ''' Edge handles are 7 pixels thick; corner handles are square and at most 16 pixels on a side.
    ''' </summary>
    Private Const MagnifierResizeEdgeThickness As Integer = 7
    Private Const MagnifierResizeCornerLength As Integer = 16

    Private Shared ReadOnly MagnifierWindowBackColor As Color = Color.FromArgb(246, 246, 246)
    Private Shared ReadOnly MagnifierTitleBackColor As Color = Color.FromArgb(238, 228, 220)
    Private Shared ReadOnly MagnifierBorderColor As Color = Color.FromArgb(90, 90, 90)

    ''' <summary>
    ''' True from a successful MagInitialize until OnHandleDestroyed calls MagUninitialize, so
    ''' initialization runs at most once per window handle.
    ''' </summary>
    Private _magnifierRuntimeInitialized As Boolean
    ''' <summary>
    ''' Zero means the native child does not exist yet or was destroyed; each native helper returns
    ''' early on zero.
    ''' </summary>
    Private _nativeMagnifierHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Drag state is set on title mouse down, read on move and cleared on mouse up.
    ''' </summary>
    Private _draggingWindow As Boolean
    Private _dragStartScreenPoint As Point
    Private _dragStartWindowLocation As Point
    ''' <summary>
    ''' True between a left-button press on a resize handle and its mouse up.
    ''' </summary>
    Private _resizingWindow As Boolean
    ' MagnifierResizeDirection: 1=left,2=right,3=top,4=bottom,5=top-left,6=top-right,7=bottom-left,8=bottom-right
    Private Enum MagnifierResizeDirection
        ''' <summary>
        ''' None is the idle value outside a resize; each other member is stored in one handle's
        ''' Tag.
        ''' </summary>
        None
        Left
        Right
        Top
        Bottom
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    ''' <summary>
    ''' Snapshot taken at resize start; every move is measured from this point and these bounds
    ''' rather than from the previous step.
    ''' </summary>
    Private _resizeDirection As MagnifierResizeDirection = MagnifierResizeDirection.None
    Private _resizeStartScreenPoint As Point
    Private _resizeStartBounds As Rectangle
    ''' <summary>
    ''' Set by ApplySavedGeometry or the first ShowMagnifier, so the default placement beside the
    ''' owner is used only when nothing was placed before.
    ''' </summary>
    Private _initialLocationApplied As Boolean
    ''' <summary>
    ''' Limits the initialization error message box to one per form instance; later failures fail
    ''' silently.
    ''' </summary>
    Private _initializationErrorShown As Boolean

    ''' <summary>
    ''' Raised on every HideMagnifier call, even when the window was already hidden.
    ''' </summary>
    Public Event MagnifierHidden As EventHandler
    ''' <summary>
    ''' Raised once when a drag or resize ends, not while it is in progress.
    ''' </summary>
    Public Event MagnifierGeometryChanged As EventHandler

    ' ---------- CONSTRUCTOR ----------

    Public Sub New()
        ' All child controls are built in code here, not by a designer.
        Name = "FormOMRFloatingMagnifier"
        Text = MagnifierWindowClassName
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        Size = New Size(MagnifierDefaultWidth, MagnifierDefaultHeight)
        MinimumSize = New Size(MagnifierMinimumWidth, MagnifierMinimumHeight)
        MaximumSize = New Size(MagnifierMaximumWidth, MagnifierMaximumHeight)
        BackColor = MagnifierWindowBackColor
        KeyPreview = True

        ' The title bar and its label both start a drag, so the whole strip except the close
        ' button moves the window.
        PanelMagnifierTitleBar = New Panel With {
            .Name = "PanelMagnifierTitleBar",
            .Dock = DockStyle.Top,
            .Height = 26,
            .BackColor = MagnifierTitleBackColor,
            .Cursor = Cursors.SizeAll
        }

        LabelMagnifierTitle = New Label With {
            .Name = "LabelMagnifierTitle",
            .Text = MagnifierWindowClassName,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(45, 45, 45),
            .BackColor = Color.Transparent,
            .Cursor = Cursors.SizeAll
        }

        ButtonMagnifierClose = New Button With {
            .Name = "ButtonMagnifierClose",
            .Text = ChrW(215),
            .Dock = DockStyle.Right,
            .Width = 30,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = MagnifierTitleBackColor,
            .ForeColor = Color.FromArgb(50, 50, 50),
            .TabStop = False,
            .Cursor = Cursors.Hand
        }
        ButtonMagnifierClose.FlatAppearance.BorderSize = 0

        ' Host for the native magnifier child, which is created as a child of this panel's handle.
        PanelMagnifierViewport = New Panel With {
            .Name = "PanelMagnifierViewport",
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black
        }
        PanelMagnifierControls = New Panel With {
            .Name = "PanelMagnifierControls",
            .Dock = DockStyle.Bottom,
            .Height = 42,
            .BackColor = MagnifierWindowBackColor,
            .Padding = New Padding(5, 2, 5, 2)
        }
        LabelMagnifierZoomValue = New Label With {
            .Name = "LabelMagnifierZoomValue",
            .Dock = DockStyle.Right,
            .Width = 60,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Bold, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(55, 55, 55)
        }
        ' LargeChange 1 makes clicks on the track one zoom step, like the arrow keys.
        TrackBarMagnifierZoom = New TrackBar With {
            .Name = "TrackBarMagnifierZoom",
            .Dock = DockStyle.Fill,
            .Minimum = MagnifierMinimumZoom,
            .Maximum = MagnifierMaximumZoom,
            .Value = MagnifierDefaultZoom,
            .TickFrequency = 1,
            .SmallChange = 1,
            .LargeChange = 1,
            .TickStyle = TickStyle.BottomRight
        }
        ' Stays stopped until ShowMagnifier starts it after the native child is ready.
        TimerMagnifierRefresh = New Timer With {
            .Interval = MagnifierRefreshIntervalMs,
            .Enabled = False
        }

        ' Each handle carries its direction in Tag, which the shared mouse handlers read back.
        PanelResizeLeft = CreateMagnifierResizeHandle("PanelResizeLeft", Cursors.SizeWE, MagnifierResizeDirection.Left)
        PanelResizeRight = CreateMagnifierResizeHandle("PanelResizeRight", Cursors.SizeWE, MagnifierResizeDirection.Right)
        PanelResizeTop = CreateMagnifierResizeHandle("PanelResizeTop", Cursors.SizeNS, MagnifierResizeDirection.Top)
        PanelResizeBottom = CreateMagnifierResizeHandle("PanelResizeBottom", Cursors.SizeNS, MagnifierResizeDirection.Bottom)
        PanelResizeTopLeft = CreateMagnifierResizeHandle("PanelResizeTopLeft", Cursors.SizeNWSE, MagnifierResizeDirection.TopLeft)
        PanelResizeTopRight = CreateMagnifierResizeHandle("PanelResizeTopRight", Cursors.SizeNESW, MagnifierResizeDirection.TopRight)
        PanelResizeBottomLeft = CreateMagnifierResizeHandle("PanelResizeBottomLeft", Cursors.SizeNESW, MagnifierResizeDirection.BottomLeft)
        PanelResizeBottomRight = CreateMagnifierResizeHandle("PanelResizeBottomRight", Cursors.SizeNWSE, MagnifierResizeDirection.BottomRight)

        PanelMagnifierTitleBar.Controls.Add(LabelMagnifierTitle)
        PanelMagnifierTitleBar.Controls.Add(ButtonMagnifierClose)
        PanelMagnifierControls.Controls.Add(TrackBarMagnifierZoom)
        PanelMagnifierControls.Controls.Add(LabelMagnifierZoomValue)
        ' WinForms docks controls in reverse order of adding, so the top and bottom panels, added
        ' later, take their space first and the Fill viewport gets the middle.
        Controls.Add(PanelMagnifierViewport)
        Controls.Add(PanelMagnifierControls)
        Controls.Add(PanelMagnifierTitleBar)
        ' The resize handles are not docked; UpdateMagnifierResizeHandles places them over the
        ' docked panels along the border.
        Controls.Add(PanelResizeLeft)
        Controls.Add(PanelResizeRight)
        Controls.Add(PanelResizeTop)
        Controls.Add(PanelResizeBottom)
        Controls.Add(PanelResizeTopLeft)
        Controls.Add(PanelResizeTopRight)
        Controls.Add(PanelResizeBottomLeft)
        Controls.Add(PanelResizeBottomRight)
        ' Form resizes relayout the handles and resize the native child.
        AddHandler Resize, AddressOf FormOMRFloatingMagnifier_Resize

        AddHandler ButtonMagnifierClose.Click, AddressOf ButtonMagnifierClose_Click
        AddHandler TrackBarMagnifierZoom.ValueChanged, AddressOf TrackBarMagnifierZoom_ValueChanged
        AddHandler TimerMagnifierRefresh.Tick, AddressOf TimerMagnifierRefresh_Tick
        AddHandler PanelMagnifierViewport.Resize, AddressOf PanelMagnifierViewport_Resize
        AddHandler PanelMagnifierTitleBar.MouseDown, AddressOf MagnifierTitle_MouseDown
        AddHandler PanelMagnifierTitleBar.MouseMove, AddressOf MagnifierTitle_MouseMove
        AddHandler PanelMagnifierTitleBar.MouseUp, AddressOf MagnifierTitle_MouseUp
        AddHandler LabelMagnifierTitle.MouseDown, AddressOf MagnifierTitle_MouseDown
        AddHandler LabelMagnifierTitle.MouseMove, AddressOf MagnifierTitle_MouseMove
        AddHandler LabelMagnifierTitle.MouseUp, AddressOf MagnifierTitle_MouseUp

        ' Value was set before the ValueChanged handler was attached, so the label has to be
        ' filled explicitly once.
        UpdateZoomLabel()
        ' Lays out the handles for the starting client size of 180 by 155.
        UpdateMagnifierResizeHandles()
    End Sub

    ' ---------- PUBLIC API ----------

    Public Sub ApplySavedGeometry(savedLeft As Integer, savedTop As Integer, savedWidth As Integer, savedHeight As Integer)
        ' Size is clamped first, then the screen is chosen from the clamped rectangle, then size
        ' and position are fitted into that screen's working area.
        Dim clampedWidth As Integer = Math.Max(MagnifierMinimumWidth, Math.Min(MagnifierMaximumWidth, savedWidth))
        Dim clampedHeight As Integer = Math.Max(MagnifierMinimumHeight, Math.Min(MagnifierMaximumHeight, savedHeight))
        Dim targetScreen As Rectangle = Screen.FromRectangle(New Rectangle(savedLeft, savedTop, clampedWidth, clampedHeight)).WorkingArea
        clampedWidth = Math.Min(clampedWidth, targetScreen.Width)
        clampedHeight = Math.Min(clampedHeight, targetScreen.Height)
        ' Example: width 180, working area 0 to 1920, saved left 1900 gives Min(1740, 1900) =
        ' 1740, so the window stays fully on screen.
        Dim clampedLeft As Integer = Math.Max(targetScreen.Left, Math.Min(targetScreen.Right - clampedWidth, savedLeft))
        Dim clampedTop As Integer = Math.Max(targetScreen.Top, Math.Min(targetScreen.Bottom - clampedHeight, savedTop))
        Bounds = New Rectangle(clampedLeft, clampedTop, clampedWidth, clampedHeight)
        ' Prevents ShowMagnifier from replacing this geometry with its default placement.
        _initialLocationApplied = True
    End Sub

    Public Sub ShowMagnifier(ownerForm As Form)
        ' A missing or disposed owner makes the call do nothing, and no MagnifierHidden event is
        ' raised.
        If ownerForm Is Nothing OrElse ownerForm.IsDisposed Then
            Return
        End If

        If Not _initialLocationApplied Then
            ApplyInitialLocation(ownerForm)
            _initialLocationApplied = True
        End If

        ' As an owned form it stays above its owner and follows it when minimized.
        If Not ReferenceEquals(Owner, ownerForm) Then
            Owner = ownerForm
        End If

        ' The form is shown before the native setup because UpdateNativeMagnifierSource does
        ' nothing while it is not visible.
        If Not Visible Then
            Show(ownerForm)
        End If

        ' On failure the window is hidden again and MagnifierHidden is raised, so callers can
        ' reset their toggle state.
        If Not EnsureNativeMagnifier() Then
            HideMagnifier()
            Return
        End If

        ' The transform is applied, the child sized and the source set before the timer starts, so
        ' the first frame is already correct.
        ApplyMagnificationFactor()
        ResizeNativeMagnifierControl()
        UpdateNativeMagnifierSource()
        TimerMagnifierRefresh.Start()
    End Sub

    Public Sub HideMagnifier()
        ' The timer is stopped first so no tick updates the source of a hidden window.
        TimerMagnifierRefresh.Stop()
        If Visible Then
            Hide()
        End If
        RaiseEvent MagnifierHidden(Me, EventArgs.Empty)
    End Sub

    Public ReadOnly Property Magnification As Integer
        Get
            ' The track bar limits this to 1 through 10.
            Return TrackBarMagnifierZoom.Value
        End Get
    End Property


    ''' <summary>
    ''' True while the magnifier window is shown and its refresh timer runs.
    ''' </summary>
    Public ReadOnly Property IsMagnifierActive As Boolean
        Get
            Return Visible AndAlso TimerMagnifierRefresh.Enabled
        End Get
    End Property

    ' ---------- PRIVATE ----------

    Private Sub ShowMagnifierInitializationError(messageText As String)
        ' Reached from each failure path of EnsureNativeMagnifier.
        If _initializationErrorShown Then
            Return
        End If

        _initializationErrorShown = True

        ' Parented to Owner so the box appears over the owning form.
        MessageBox.Show(
            Owner,
            OMRMessageBoxText.F("M059", "{0}\n\nUse a 64-bit build on 64-bit Windows.", messageText),
            OMRMessageBoxText.T("M060", "Magnifier"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Returns True at once when the child exists, so repeated shows reuse it.
    ''' </summary>
    Private Function EnsureNativeMagnifier() As Boolean
        If _nativeMagnifierHandle <> IntPtr.Zero Then
            Return True
        End If

        Try
            If Not _magnifierRuntimeInitialized Then
                If Not MagInitialize() Then
                    ' Win32Exception turns the last Win32 error code into a readable message.
                    ShowMagnifierInitializationError(New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error()).Message)
                    Return False
                End If
                _magnifierRuntimeInitialized = True
            End If

            ' The layered form is drawn only once its alpha is set.
            SetLayeredWindowAttributes(Handle, 0, 255, LWA_ALPHA)

            ' Created at least 1 by 1 pixel so a collapsed viewport still yields a valid window;
            ' its instance handle comes from this assembly's module.
            _nativeMagnifierHandle = CreateWindowEx(
                0,
                MagnifierWindowClassName,
                "OMRMagnifierView",
                WS_CHILD Or WS_VISIBLE Or MS_SHOWMAGNIFIEDCURSOR,
                0,
                0,
                Math.Max(1, PanelMagnifierViewport.ClientSize.Width),
                Math.Max(1, PanelMagnifierViewport.ClientSize.Height),
                PanelMagnifierViewport.Handle,
                IntPtr.Zero,
                Marshal.GetHINSTANCE(GetType(FormOMRFloatingMagnifier).Module),
                IntPtr.Zero)
            If _nativeMagnifierHandle = IntPtr.Zero Then
                ShowMagnifierInitializationError(New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error()).Message)
                Return False
            End If

            ' The magnifier window itself is left out of the magnified picture.
            MagSetWindowFilterList(_nativeMagnifierHandle, MW_FILTERMODE_EXCLUDE, 1, New IntPtr() {Handle})
            ' The result of the filter call is not checked; success depends only on creating the
            ' child.
            Return True
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Magnification.dll exists only on Windows.
            ShowMagnifierInitializationError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The child is destroyed before MagUninitialize, and both flags are reset so a recreated
    ''' handle initializes again on the next show.
    ''' </summary>
    Protected Overrides Sub OnHandleDestroyed(e As EventArgs)
        TimerMagnifierRefresh.Stop()
        If _nativeMagnifierHandle <> IntPtr.Zero Then
            DestroyWindow(_nativeMagnifierHandle)
            _nativeMagnifierHandle = IntPtr.Zero
        End If

        If _magnifierRuntimeInitialized Then
            MagUninitialize()
            _magnifierRuntimeInitialized = False
        End If

        MyBase.OnHandleDestroyed(e)
    End Sub

    Private Sub ApplyMagnificationFactor()
        If _nativeMagnifierHandle = IntPtr.Zero Then
            Return
        End If

        ' The integer zoom is clamped to 1 through 10 and used as a Single for the matrix.
        Dim magnificationFactor As Single = Math.Max(MagnifierMinimumZoom, Math.Min(MagnifierMaximumZoom, TrackBarMagnifierZoom.Value))
        ' The matrix scales x and y by the factor with no translation; zoom 3 gives V00 = V11 = 3
        ' and V22 = 1.
        Dim transform As MagTransform = New MagTransform() With {
            .V00 = magnificationFactor,
            .V01 = 0.0F,
            .V02 = 0.0F,
            .V10 = 0.0F,
            .V11 = magnificationFactor,
            .V12 = 0.0F,
            .V20 = 0.0F,
            .V21 = 0.0F,
            .V22 = 1.0F
        }
        MagSetWindowTransform(_nativeMagnifierHandle, transform)
    End Sub

    Private Sub UpdateNativeMagnifierSource()
        ' Does nothing before the child exists or while the form is hidden.
        If _nativeMagnifierHandle = IntPtr.Zero OrElse Not Visible Then
            Return
        End If

        Dim cursorPosition As NativePoint
        If Not GetCursorPos(cursorPosition) Then
            Return
        End If

        ' Keep the magnifier position static while the cursor is over the magnifier window.
        Dim magnifierWindowBounds As Rectangle = Bounds
        If magnifierWindowBounds.Contains(MousePosition) Then
            Return
        End If

        Dim zoomFactor As Double = Math.Max(MagnifierMinimumZoom, Math.Min(MagnifierMaximumZoom, TrackBarMagnifierZoom.Value))
        Dim viewportWidth As Integer = Math.Max(1, PanelMagnifierViewport.ClientSize.Width)
        Dim viewportHeight As Integer = Math.Max(1, PanelMagnifierViewport.ClientSize.Height)
        ' Example: a 180 by 87 viewport at zoom 2 gives a 90 by 44 source (87 / 2 = 43.5, which
        ' CInt rounds to the even 44).
        Dim sourceWidth As Integer = Math.Max(1, CInt(viewportWidth / zoomFactor))
        Dim sourceHeight As Integer = Math.Max(1, CInt(viewportHeight / zoomFactor))
        ' With the cursor at (500, 300), left = 500 - 45 = 455 and top = 300 - 22 = 278, so the
        ' source spans 455 to 545 and 278 to 322, centred on the cursor.
        Dim left As Integer = cursorPosition.X - (sourceWidth \ 2)
        Dim top As Integer = cursorPosition.Y - (sourceHeight \ 2)

        Dim sourceRectangle As NativeRect = New NativeRect With {
            .Left = left,
            .Top = top,
            .Right = left + sourceWidth,
            .Bottom = top + sourceHeight
        }
        MagSetWindowSource(_nativeMagnifierHandle, sourceRectangle)
        ' Forces a repaint so the new source appears without waiting for other invalidation.
        InvalidateRect(_nativeMagnifierHandle, IntPtr.Zero, False)
    End Sub

    Private Sub ResizeNativeMagnifierControl()
        If _nativeMagnifierHandle = IntPtr.Zero Then
            Return
        End If

        ' The child is pinned at 0,0 and given the viewport's full client size, at least 1 pixel
        ' each way.
        MoveWindow(_nativeMagnifierHandle, 0, 0, Math.Max(1, PanelMagnifierViewport.ClientSize.Width), Math.Max(1, PanelMagnifierViewport.ClientSize.Height), True)
    End Sub

    Private Sub TimerMagnifierRefresh_Tick(sender As Object, e As EventArgs)
        ' Each tick re-centres the source on the cursor; this is how the view follows the mouse.
        UpdateNativeMagnifierSource()
    End Sub

    ''' <summary>
    ''' The transform is set before the source, because the source size is computed from the same
    ''' zoom.
    ''' </summary>
    Private Sub TrackBarMagnifierZoom_ValueChanged(sender As Object, e As EventArgs)
        UpdateZoomLabel()
        ApplyMagnificationFactor()
        UpdateNativeMagnifierSource()
    End Sub

    ''' <summary>
    ''' A new viewport size changes both the child's size and the source area it needs.
    ''' </summary>
    Private Sub PanelMagnifierViewport_Resize(sender As Object, e As EventArgs)
        ResizeNativeMagnifierControl()
        UpdateNativeMagnifierSource()
    End Sub

    ''' <summary>
    ''' Closing only hides the window; the native child and runtime stay alive for the next show.
    ''' </summary>
    Private Sub ButtonMagnifierClose_Click(sender As Object, e As EventArgs)
        HideMagnifier()
    End Sub

    Private Sub UpdateZoomLabel()
        LabelMagnifierZoomValue.Text = "Zoom: " & TrackBarMagnifierZoom.Value.ToString() & "x"
    End Sub

    ''' <summary>
    ''' Positions are stored in screen coordinates because e.Location is relative to the control and
    ''' would shift as the window moves under the cursor.
    ''' </summary>
    Private Sub MagnifierTitle_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        _draggingWindow = True
        _dragStartScreenPoint = MousePosition
        _dragStartWindowLocation = Location
    End Sub

    Private Sub MagnifierTitle_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _draggingWindow OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim currentScreenPoint As Point = MousePosition
        ' Example: start location (100, 100), press at (150, 110), cursor now at (170, 130) gives
        ' a new location of (120, 120).
        Location = New Point(
            _dragStartWindowLocation.X + currentScreenPoint.X - _dragStartScreenPoint.X,
            _dragStartWindowLocation.Y + currentScreenPoint.Y - _dragStartScreenPoint.Y)
    End Sub

    ''' <summary>
    ''' MouseUp can arrive without a drag, for example after a right click; the event is raised only
    ''' when a drag was active.
    ''' </summary>
    Private Sub MagnifierTitle_MouseUp(sender As Object, e As MouseEventArgs)
        Dim wasDragging As Boolean = _draggingWindow
        _draggingWindow = False
        If wasDragging Then
            RaiseEvent MagnifierGeometryChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The handle takes the form's BackColor at creation, which the constructor has already set, so
    ''' it blends with the border.
    ''' </summary>
    Private Function CreateMagnifierResizeHandle(controlName As String, resizeCursor As Cursor, direction As MagnifierResizeDirection) As Panel
        Dim resizeHandle As New Panel() With {
            .Name = controlName,
            .BackColor = BackColor,
            .Cursor = resizeCursor,
            .Tag = direction,
            .TabStop = False
        }

        AddHandler resizeHandle.MouseDown, AddressOf MagnifierResizeHandle_MouseDown
        AddHandler resizeHandle.MouseMove, AddressOf MagnifierResizeHandle_MouseMove
        AddHandler resizeHandle.MouseUp, AddressOf MagnifierResizeHandle_MouseUp

        Return resizeHandle
    End Function

    Private Sub UpdateMagnifierResizeHandles()
        Dim clientWidth As Integer = Math.Max(1, ClientSize.Width)
        Dim clientHeight As Integer = Math.Max(1, ClientSize.Height)
        Dim edgeThickness As Integer = MagnifierResizeEdgeThickness
        ' The corner is a third of the shorter client side, at least the edge thickness and at
        ' most 16; with the 78-pixel minimum height it comes out as 16.
        Dim cornerSize As Integer = Math.Min(MagnifierResizeCornerLength, Math.Max(edgeThickness, Math.Min(clientWidth, clientHeight) \ 3))

        ' Edge handles run between the corner squares so they do not overlap them; Max(1, ...)
        ' keeps their lengths positive on tiny clients.
        PanelResizeLeft.Bounds = New Rectangle(0, cornerSize, edgeThickness, Math.Max(1, clientHeight - cornerSize * 2))
        PanelResizeRight.Bounds = New Rectangle(Math.Max(0, clientWidth - edgeThickness), cornerSize, edgeThickness, Math.Max(1, clientHeight - cornerSize * 2))
        PanelResizeTop.Bounds = New Rectangle(cornerSize, 0, Math.Max(1, clientWidth - cornerSize * 2), edgeThickness)
        PanelResizeBottom.Bounds = New Rectangle(cornerSize, Math.Max(0, clientHeight - edgeThickness), Math.Max(1, clientWidth - cornerSize * 2), edgeThickness)

        PanelResizeTopLeft.Bounds = New Rectangle(0, 0, cornerSize, cornerSize)
        PanelResizeTopRight.Bounds = New Rectangle(Math.Max(0, clientWidth - cornerSize), 0, cornerSize, cornerSize)
        PanelResizeBottomLeft.Bounds = New Rectangle(0, Math.Max(0, clientHeight - cornerSize), cornerSize, cornerSize)
        PanelResizeBottomRight.Bounds = New Rectangle(Math.Max(0, clientWidth - cornerSize), Math.Max(0, clientHeight - cornerSize), cornerSize, cornerSize)

        ' Brought to front so the handles lie above the docked panels and receive the mouse;
        ' corners come last and so sit on top.
        PanelResizeLeft.BringToFront()
        PanelResizeRight.BringToFront()
        PanelResizeTop.BringToFront()
        PanelResizeBottom.BringToFront()
        PanelResizeTopLeft.BringToFront()
        PanelResizeTopRight.BringToFront()
        PanelResizeBottomLeft.BringToFront()
        PanelResizeBottomRight.BringToFront()
    End Sub

    ''' <summary>
    ''' The handles are relaid first, then the native child follows the new viewport size.
    ''' </summary>
    Private Sub FormOMRFloatingMagnifier_Resize(sender As Object, e As EventArgs)
        UpdateMagnifierResizeHandles()
        ResizeNativeMagnifierControl()
        UpdateNativeMagnifierSource()
    End Sub

    ''' <summary>
    ''' Only a left press on a handle tagged with a direction starts a resize.
    ''' </summary>
    Private Sub MagnifierResizeHandle_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim resizeHandle As Panel = TryCast(sender, Panel)
        If resizeHandle Is Nothing OrElse Not TypeOf resizeHandle.Tag Is MagnifierResizeDirection Then
            Return
        End If

        _resizingWindow = True
        _resizeDirection = CType(resizeHandle.Tag, MagnifierResizeDirection)
        _resizeStartScreenPoint = MousePosition
        _resizeStartBounds = Bounds
        ' Capturing the mouse keeps MouseMove arriving after the cursor leaves the 7-pixel handle.
        resizeHandle.Capture = True
    End Sub

    Private Sub MagnifierResizeHandle_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _resizingWindow OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim currentScreenPoint As Point = MousePosition
        Dim deltaX As Integer = currentScreenPoint.X - _resizeStartScreenPoint.X
        Dim deltaY As Integer = currentScreenPoint.Y - _resizeStartScreenPoint.Y
        Dim proposedLeft As Integer = _resizeStartBounds.Left
        Dim proposedTop As Integer = _resizeStartBounds.Top
        Dim proposedRight As Integer = _resizeStartBounds.Right
        Dim proposedBottom As Integer = _resizeStartBounds.Bottom

        ' Each direction moves only the edges it owns; the others keep their starting values.
        Select Case _resizeDirection
            Case MagnifierResizeDirection.Left
                proposedLeft += deltaX
            Case MagnifierResizeDirection.Right
                proposedRight += deltaX
            Case MagnifierResizeDirection.Top
                proposedTop += deltaY
            Case MagnifierResizeDirection.Bottom
                proposedBottom += deltaY
            Case MagnifierResizeDirection.TopLeft
                proposedLeft += deltaX
                proposedTop += deltaY
            Case MagnifierResizeDirection.TopRight
                proposedRight += deltaX
                proposedTop += deltaY
            Case MagnifierResizeDirection.BottomLeft
                proposedLeft += deltaX
                proposedBottom += deltaY
            Case MagnifierResizeDirection.BottomRight
                proposedRight += deltaX
                proposedBottom += deltaY
        End Select

        ' Clamping and choosing the anchored edge happen in ApplyManualResizeBounds.
        ApplyManualResizeBounds(proposedLeft, proposedTop, proposedRight, proposedBottom)
    End Sub

    ''' <summary>
    ''' Releases the capture, clears the resize state and reports the new geometry once.
    ''' </summary>
    Private Sub MagnifierResizeHandle_MouseUp(sender As Object, e As MouseEventArgs)
        If Not _resizingWindow Then
            Return
        End If

        Dim resizeHandle As Panel = TryCast(sender, Panel)
        If resizeHandle IsNot Nothing Then
            resizeHandle.Capture = False
        End If
        _resizingWindow = False
        _resizeDirection = MagnifierResizeDirection.None
        RaiseEvent MagnifierGeometryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Size is clamped to the limits, and the edge opposite the dragged one stays fixed.
    ''' </summary>
    Private Sub ApplyManualResizeBounds(proposedLeft As Integer, proposedTop As Integer, proposedRight As Integer, proposedBottom As Integer)
        Dim proposedWidth As Integer = proposedRight - proposedLeft
        Dim proposedHeight As Integer = proposedBottom - proposedTop
        Dim isLeftResize As Boolean = _resizeDirection = MagnifierResizeDirection.Left OrElse _resizeDirection = MagnifierResizeDirection.TopLeft OrElse _resizeDirection = MagnifierResizeDirection.BottomLeft
        Dim isTopResize As Boolean = _resizeDirection = MagnifierResizeDirection.Top OrElse _resizeDirection = MagnifierResizeDirection.TopLeft OrElse _resizeDirection = MagnifierResizeDirection.TopRight

        proposedWidth = Math.Max(MagnifierMinimumWidth, Math.Min(MagnifierMaximumWidth, proposedWidth))
        proposedHeight = Math.Max(MagnifierMinimumHeight, Math.Min(MagnifierMaximumHeight, proposedHeight))

        ' Example: start bounds left 100 and width 180 (right 280); dragging the left edge 120
        ' pixels right proposes width 60, clamped to 90, so left becomes 280 - 90 = 190 and the
        ' right edge stays put.
        Dim resizedLeft As Integer = If(isLeftResize, proposedRight - proposedWidth, proposedLeft)
        Dim resizedTop As Integer = If(isTopResize, proposedBottom - proposedHeight, proposedTop)
        Bounds = New Rectangle(resizedLeft, resizedTop, proposedWidth, proposedHeight)
    End Sub

    ''' <summary>
    ''' KeyPreview lets the form see Escape even when a child control, such as the track bar, has
    ''' focus.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            e.Handled = True
            HideMagnifier()
            Return
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only user closing is turned into hiding; other close reasons, such as the owner closing
        ' or the application exiting, close the form normally.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not IsDisposed Then
            e.Cancel = True
            HideMagnifier()
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using borderPen As New Pen(MagnifierBorderColor, 1.0F)
            ' Width and height are reduced by 1 because DrawRectangle draws one pixel beyond its
            ' given size.
            e.Graphics.DrawRectangle(borderPen, 0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Example: owner right 1200 and top 100 with width 180 give (985, 195) before the position is
    ''' clamped into the owner's screen working area.
    ''' </summary>
    Private Sub ApplyInitialLocation(ownerForm As Form)
        Dim workingArea As Rectangle = Screen.FromControl(ownerForm).WorkingArea
        Dim left As Integer = ownerForm.Right - Width - 35
        Dim top As Integer = ownerForm.Top + 95
        left = Math.Max(workingArea.Left, Math.Min(workingArea.Right - Width, left))
        top = Math.Max(workingArea.Top, Math.Min(workingArea.Bottom - Height, top))
        Location = New Point(left, top)
    End Sub

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim createParameters As CreateParams = MyBase.CreateParams
            ' WS_EX_LAYERED is why EnsureNativeMagnifier sets full alpha; WS_CLIPCHILDREN keeps
            ' form painting from drawing over the native child.
            createParameters.ExStyle = createParameters.ExStyle Or WS_EX_LAYERED
            createParameters.Style = createParameters.Style Or WS_CLIPCHILDREN
            Return createParameters
        End Get
    End Property

    ''' <summary>
    ''' Same layout as the Win32 POINT structure filled by GetCursorPos.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativePoint
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Same layout as the Win32 RECT structure; Right and Bottom are computed as left plus width
    ''' and top plus height.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeRect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Nine floats in row order form the 3x3 matrix; only V00, V11 and V22 are non-zero for plain
    ''' scaling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MagTransform
        Public V00 As Single
        Public V01 As Single
        Public V02 As Single
        Public V10 As Single
        Public V11 As Single
        Public V12 As Single
        Public V20 As Single
        Public V21 As Single
        Public V22 As Single
    End Structure

End Class
