' Keeps an inspector panel in a child window that floats inside a host control, can be dragged by
' its top grip strip, and remembers its position and size in a settings file. Callers must call
' Attach first, which parents the window, restores saved state and leaves it hidden; SetContent
' docks the inspector into the content panel, and ShowAtSavedLocation or BeginExternalDrag make it
' visible. Grip mouse events drive a drag that ends in FinishDrag, which offers the drop point to
' ExternalDropRequested handlers and then either hides the window or clamps and saves its new
' location. The smaller classes are event arguments and the grip's painting.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' Hosts a draggable inspector tool window inside a host control and remembers its position and size.
''' </summary>
Friend NotInheritable Class OMRInspectorFloatingToolWindow
    Inherits UserControl

    ''' <summary>
    ''' Sizes here are logical pixels at 96 DPI and go through ScaleLogical; at 144 DPI the 11-pixel
    ''' grip becomes 16 (16.5 rounds to even) and the minimum size becomes 330 by 270.
    ''' </summary>
    Private Const GripLogicalHeight As Integer = 11
    Private Const MinimumLogicalWidth As Integer = 220
    Private Const MinimumLogicalHeight As Integer = 180
    Private Shared ReadOnly WindowBackColor As Color = Color.FromArgb(69, 71, 76)
    Private Shared ReadOnly WindowBorderColor As Color = Color.FromArgb(46, 48, 52)
    Private ReadOnly _grip As OMRInspectorToolWindowGrip
    Private ReadOnly _contentHost As Panel
    ''' <summary>
    ''' Set by Attach; while it is missing, the drag methods return early and ConstrainLocation
    ''' passes points through unchanged.
    ''' </summary>
    Private _hostControl As Control
    ''' <summary>
    ''' True from a grip press or BeginExternalDrag until FinishDrag; MouseMove repositions the
    ''' window only while it is set.
    ''' </summary>
    Private _isDragging As Boolean
    ''' <summary>
    ''' Cursor position in the window's own client coordinates at drag start, subtracted from later
    ''' cursor positions so the same point of the window stays under the mouse.
    ''' </summary>
    Private _dragOffset As Point
    ''' <summary>
    ''' Last settled location in host client coordinates; ShowAtSavedLocation reopens here, and
    ''' SaveState writes it while the window is hidden.
    ''' </summary>
    Private _savedLocation As Point
    Private _settingsFilePath As String

    ''' <summary>
    ''' Raised once per finished drag; a handler that sets Handled takes the drop, and the window is
    ''' then hidden instead of staying where it was dropped.
    ''' </summary>
    Public Event ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' Automatic scaling is off; every size is scaled by hand through ScaleLogical.
        AutoScaleMode = AutoScaleMode.None
        BackColor = WindowBackColor
        BorderStyle = BorderStyle.FixedSingle
        Margin = Padding.Empty
        ' The one-pixel padding insets the docked children so the outline drawn in OnPaint stays
        ' visible.
        Padding = New Padding(1)

        _grip = New OMRInspectorToolWindowGrip() With {
            .Name = "InspectorFloatingGrip",
            .Dock = DockStyle.Top,
            .Height = ScaleLogical(GripLogicalHeight),
            .Cursor = Cursors.SizeAll,
            .TabStop = False
        }

        _contentHost = New Panel() With {
            .Name = "InspectorFloatingContentHost",
            .Dock = DockStyle.Fill,
            .BackColor = WindowBackColor,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }

        Controls.Add(_contentHost)
        Controls.Add(_grip)
        _grip.BringToFront()

        ' Only the grip starts drags; presses on the content never move the window.
        AddHandler _grip.MouseDown, AddressOf Grip_MouseDown
        AddHandler _grip.MouseMove, AddressOf Grip_MouseMove
        AddHandler _grip.MouseUp, AddressOf Grip_MouseUp
        AddHandler _grip.MouseCaptureChanged, AddressOf Grip_MouseCaptureChanged
    End Sub

    ''' <summary>
    ''' Calling Attach again moves the window to the new host and reloads the state from the new
    ''' settings file.
    ''' </summary>
    Public Sub Attach(hostControl As Control, defaultLocation As Point, defaultSize As Size, settingsFileName As String)
        If hostControl Is Nothing Then
            Throw New ArgumentNullException(NameOf(hostControl))
        End If

        _hostControl = hostControl
        _savedLocation = defaultLocation
        ' A default size below the scaled minimum is raised to it, so 200x150 at 96 DPI becomes
        ' 220x180.
        Size = New Size(Math.Max(ScaleLogical(MinimumLogicalWidth), defaultSize.Width), Math.Max(ScaleLogical(MinimumLogicalHeight), defaultSize.Height))
        _settingsFilePath = OMRUserStorage.IniPath(settingsFileName)

        ' Removing the window from its previous parent first keeps it in a single Controls
        ' collection.
        If Parent IsNot hostControl Then
            If Parent IsNot Nothing Then
                Parent.Controls.Remove(Me)
            End If
            hostControl.Controls.Add(Me)
        End If

        ' LoadState runs after the host and default size are set, so keys missing from the file
        ' keep those defaults.
        LoadState()
        Location = ConstrainLocation(_savedLocation)
        Visible = False
        BringToFront()
    End Sub

    ''' <summary>
    ''' Does nothing for a null or disposed control; otherwise moves it out of its current parent
    ''' into the content host and makes it fill that panel.
    ''' </summary>
    Public Sub SetContent(contentControl As Control)
        If contentControl Is Nothing OrElse contentControl.IsDisposed Then
            Return
        End If

        If contentControl.Parent IsNot _contentHost Then
            If contentControl.Parent IsNot Nothing Then
                contentControl.Parent.Controls.Remove(contentControl)
            End If
            _contentHost.Controls.Add(contentControl)
        End If

        contentControl.Dock = DockStyle.Fill
        contentControl.Visible = True
        contentControl.BringToFront()
    End Sub

    ''' <summary>
    ''' Shows the window and starts a drag as if the grip had been pressed at mouseScreenPoint,
    ''' without any MouseDown on the grip.
    ''' </summary>
    Public Sub BeginExternalDrag(mouseScreenPoint As Point)
        If _hostControl Is Nothing OrElse _hostControl.IsDisposed Then
            Return
        End If

        Visible = True
        BringToFront()

        Dim clientPoint As Point = _hostControl.PointToClient(mouseScreenPoint)
        ' Centres the window horizontally and the grip vertically on the cursor: with the cursor
        ' at host point (400, 100), width 300 and grip height 16, the proposed location is (250,
        ' 92) before clamping.
        Location = ConstrainLocation(New Point(clientPoint.X - Math.Max(1, Width \ 2), clientPoint.Y - Math.Max(1, _grip.Height \ 2)))
        ' The offset is read after Location is set, so if clamping moved the window the offset
        ' still matches where the cursor sits on it.
        _dragOffset = PointToClient(mouseScreenPoint)
        _isDragging = True
        ' Capturing the mouse on the grip sends the following moves and the release to the grip
        ' handlers even while the cursor is outside the grip.
        _grip.Capture = True
    End Sub

    ''' <summary>
    ''' The saved location is clamped again because the host may have been resized since it was
    ''' stored.
    ''' </summary>
    Public Sub ShowAtSavedLocation()
        Location = ConstrainLocation(_savedLocation)
        Visible = True
        BringToFront()
    End Sub

    Private Sub Grip_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse _hostControl Is Nothing OrElse _hostControl.IsDisposed Then
            Return
        End If

        _isDragging = True
        _dragOffset = PointToClient(MousePosition)
        _grip.Capture = True
        BringToFront()
    End Sub

    Private Sub Grip_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _isDragging OrElse _hostControl Is Nothing OrElse _hostControl.IsDisposed Then
            Return
        End If

        Dim clientPoint As Point = _hostControl.PointToClient(MousePosition)
        ' With the grab point at (40, 5) and the cursor at host point (300, 200), the window moves
        ' to (260, 195) before clamping.
        Location = ConstrainLocation(New Point(clientPoint.X - _dragOffset.X, clientPoint.Y - _dragOffset.Y))
        BringToFront()
    End Sub

    Private Sub Grip_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        FinishDrag()
    End Sub

    ''' <summary>
    ''' Ends the drag when capture is lost without a left release, so the window is not left in the
    ''' dragging state.
    ''' </summary>
    Private Sub Grip_MouseCaptureChanged(sender As Object, e As EventArgs)
        If _isDragging AndAlso Not _grip.Capture Then
            FinishDrag()
        End If
    End Sub

    Private Sub FinishDrag()
        If Not _isDragging Then
            Return
        End If

        ' The flag is cleared before capture is released, so the MouseCaptureChanged raised by
        ' that release finds no drag and FinishDrag does not run twice.
        _isDragging = False
        If _grip.Capture Then
            _grip.Capture = False
        End If

        Dim dropEventArgs As New OMRToolWindowDropEventArgs(MousePosition)
        RaiseEvent ExternalDropRequested(Me, dropEventArgs)
        ' A handled drop hides the window and skips saving, so _savedLocation keeps the previous
        ' settled spot.
        If dropEventArgs.Handled Then
            Visible = False
            Return
        End If

        _savedLocation = ConstrainLocation(Location)
        Location = _savedLocation
        SaveState()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Clamps a proposed top-left so the window lies inside the host's client area, pinning an axis
    ''' to 0 when the window is larger than the host; for an 800x600 host and a 300x400 window,
    ''' (-20, 350) becomes (0, 200).
    ''' </summary>
    Private Function ConstrainLocation(proposed As Point) As Point
        If _hostControl Is Nothing Then
            Return proposed
        End If

        Dim maxLeft As Integer = Math.Max(0, _hostControl.ClientSize.Width - Width)
        Dim maxTop As Integer = Math.Max(0, _hostControl.ClientSize.Height - Height)
        Return New Point(Math.Max(0, Math.Min(maxLeft, proposed.X)), Math.Max(0, Math.Min(maxTop, proposed.Y)))
    End Function

    ''' <summary>
    ''' Writes the lines X, Y, Width and Height as key=value; the position is the current Location
    ''' only while visible, the size is always the current one, and nothing happens until Attach has
    ''' set a path.
    ''' </summary>
    Public Sub SaveState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) Then
            Return
        End If

        If Visible Then
            _savedLocation = Location
        End If

        ' I/O and permission errors are swallowed, so a failed write only means the state is not
        ' kept.
        Try
            Dim directoryPath As String = Path.GetDirectoryName(_settingsFilePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            File.WriteAllLines(_settingsFilePath, New String() {"X=" & _savedLocation.X.ToString(), "Y=" & _savedLocation.Y.ToString(), "Width=" & Width.ToString(), "Height=" & Height.ToString()})
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Lines without '=' or starting with it are skipped, as are values that are not integers; keys
    ''' match ignoring case, and a repeated key keeps its last value.
    ''' </summary>
    Private Sub LoadState()
        If String.IsNullOrWhiteSpace(_settingsFilePath) OrElse Not File.Exists(_settingsFilePath) Then
            Return
        End If

        Try
            Dim settingsMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In File.ReadAllLines(_settingsFilePath)
                Dim separatorIndex As Integer = line.IndexOf("="c)
                If separatorIndex <= 0 Then
                    Continue For
                End If

                Dim key As String = line.Substring(0, separatorIndex).Trim()
                Dim value As Integer
                If Integer.TryParse(line.Substring(separatorIndex + 1).Trim(), value) Then
                    settingsMap(key) = value
                End If
            Next

            Dim savedX As Integer = _savedLocation.X
            Dim savedY As Integer = _savedLocation.Y
            Dim savedWidth As Integer = Width
            Dim savedHeight As Integer = Height

            If settingsMap.ContainsKey("X") Then
                savedX = settingsMap("X")
            End If
            If settingsMap.ContainsKey("Y") Then
                savedY = settingsMap("Y")
            End If
            If settingsMap.ContainsKey("Width") Then
                savedWidth = settingsMap("Width")
            End If
            If settingsMap.ContainsKey("Height") Then
                savedHeight = settingsMap("Height")
            End If

            ' The loaded location is not clamped here; Attach clamps it after this returns.
            _savedLocation = New Point(savedX, savedY)
            ' Stored sizes are raised to the scaled minimums, so Width=100 still yields 220 at 96
            ' DPI.
            Size = New Size(Math.Max(ScaleLogical(MinimumLogicalWidth), savedWidth), Math.Max(ScaleLogical(MinimumLogicalHeight), savedHeight))
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Converts a logical length to device pixels, treating any DPI below 96 as 96 so values never
    ''' shrink; the result is at least 1.
    ''' </summary>
    Private Function ScaleLogical(value As Integer) As Integer
        Dim effectiveDpi As Integer = Math.Max(96, DeviceDpiOf(Me))
        Return Math.Max(1, CInt(Math.Round(value * effectiveDpi / 96.0R)))
    End Function

    ''' <summary>
    ''' The -1 keeps the right and bottom outline lines inside the client area.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using outlinePen As New Pen(WindowBorderColor, 1.0F)
            e.Graphics.DrawRectangle(outlinePen, 0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        End Using
    End Sub
End Class

''' <summary>
''' Carries the screen point where a dragged tool window was released.
''' </summary>
Public NotInheritable Class OMRToolWindowDropEventArgs
    Inherits EventArgs

    Private _ScreenPoint As Point
    Private _Handled As Boolean

    ''' <summary>
    ''' Handled starts false, and only a handler that sets it changes how the window reacts to the
    ''' drop.
    ''' </summary>
    Public Sub New(screenPointValue As Point)
        Handled = False
        _ScreenPoint = screenPointValue
    End Sub

    Public ReadOnly Property ScreenPoint As Point
        Get
            Return _ScreenPoint
        End Get
    End Property

    Public Property Handled As Boolean
        Get
            Return _Handled
        End Get
        Set(value As Boolean)
            _Handled = value
        End Set
    End Property
End Class

''' <summary>
''' Carries the tool kind and mouse location of a toolbox shelf tool restore request.
''' </summary>
Friend NotInheritable Class OMRToolboxShelfRestoreEventArgs
    Inherits EventArgs

    Private _ToolKind As OMRToolboxShelfToolKind
    Private _MouseScreenPoint As Point

    Public Sub New(toolKindValue As OMRToolboxShelfToolKind, mouseScreenPointValue As Point)
        _ToolKind = toolKindValue
        _MouseScreenPoint = mouseScreenPointValue
    End Sub

    Public ReadOnly Property ToolKind As OMRToolboxShelfToolKind
        Get
            Return _ToolKind
        End Get
    End Property

    Public ReadOnly Property MouseScreenPoint As Point
        Get
            Return _MouseScreenPoint
        End Get
    End Property
End Class

''' <summary>
''' Draws the grip area of a floating tool window.
''' </summary>
Friend NotInheritable Class OMRInspectorToolWindowGrip
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.FromArgb(61, 63, 68)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias

        ' Three lines sit two pixels apart around the centre, each at most 36 pixels long and kept
        ' 6 pixels from the sides; a 100-pixel-wide grip gets lines from x 32 to 68.
        Dim centerY As Integer = ClientSize.Height \ 2
        Using dotPen As New Pen(Color.FromArgb(150, 153, 160), 1.0F)
            For offsetIndex As Integer = -2 To 2 Step 2
                e.Graphics.DrawLine(dotPen, Math.Max(6, (ClientSize.Width \ 2) - 18), centerY + offsetIndex, Math.Min(ClientSize.Width - 6, (ClientSize.Width \ 2) + 18), centerY + offsetIndex)
            Next
        End Using
    End Sub
End Class
