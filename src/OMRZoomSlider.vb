' Owner-drawn zoom slider that paints a track line, a round handle and an "N%" label at the right.
' Every value change, whether from the range setters, a mouse drag or the keys, goes through the
' Value setter. That setter clamps the value to Minimum..Maximum, snaps it to SmallChange steps
' counted from Minimum, and raises ValueChanged only when the stored value really changes. OnPaint
' and UpdateValueFromMouseX compute the same track geometry separately, so the two must change
' together.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DefaultEvent("ValueChanged")>
<DefaultProperty("Value")>
Public NotInheritable Class OMRZoomSlider
    Inherits Control

    Private _minimum As Integer = 50
    Private _maximum As Integer = 200
    Private _value As Integer = 100
    Private _smallChange As Integer = 5
    Private _trackColor As Color = Color.FromArgb(145, 145, 145)
    Private _handleColor As Color = Color.FromArgb(72, 176, 248)
    Private _handleBorderColor As Color = Color.FromArgb(0, 56, 120)
    Private _textColor As Color = Color.FromArgb(70, 70, 70)
    Private _isDragging As Boolean
    Private _isMouseOver As Boolean
    ''' <summary>
    ''' Size is in pixels, so the label size does not follow the screen DPI setting; the font is
    ''' owned here and disposed in Dispose.
    ''' </summary>
    Private ReadOnly _percentageFont As New Font("Segoe UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)

    Public Event ValueChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.Selectable Or
                 ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer, True)
        Size = New Size(126, 22)
        Cursor = Cursors.Hand
        TabStop = True
        AccessibleRole = AccessibleRole.Slider
        AccessibleName = "Answer sheet zoom"
        UpdateStyles()
    End Sub

    <DefaultValue(50)>
    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            ' Limiting to _maximum keeps Minimum <= Maximum; Value is then reassigned so the
            ' current value is clamped and snapped to the new range.
            _minimum = System.Math.Min(value, _maximum)
            Me.Value = _value
            ' The Value setter skips repainting when the value is unchanged, so the track is
            ' invalidated here explicitly.
            Invalidate()
        End Set
    End Property

    <DefaultValue(200)>
    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(value As Integer)
            ' Raised to at least _minimum so the range never inverts.
            _maximum = System.Math.Max(value, _minimum)
            Me.Value = _value
            Invalidate()
        End Set
    End Property

    <DefaultValue(100)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(newValue As Integer)
            ' Clamping comes first, then snapping. For example, with Minimum 50 and SmallChange 5,
            ' a request of 103 becomes 105 and 102 becomes 100.
            Dim snappedValue As Integer = SnapValue(System.Math.Max(_minimum, System.Math.Min(_maximum, newValue)))
            If _value = snappedValue Then
                Return
            End If

            _value = snappedValue
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <DefaultValue(5)>
    Public Property SmallChange As Integer
        Get
            Return _smallChange
        End Get
        Set(value As Integer)
            ' At least 1, because SnapValue divides by this value.
            _smallChange = System.Math.Max(1, value)
            Me.Value = _value
        End Set
    End Property

    Public Property TrackColor As Color
        Get
            Return _trackColor
        End Get
        Set(value As Color)
            _trackColor = value
            Invalidate()
        End Set
    End Property

    Public Property HandleColor As Color
        Get
            Return _handleColor
        End Get
        Set(value As Color)
            _handleColor = value
            Invalidate()
        End Set
    End Property

    Public Property HandleBorderColor As Color
        Get
            Return _handleBorderColor
        End Get
        Set(value As Color)
            _handleBorderColor = value
            Invalidate()
        End Set
    End Property

    Public Property PercentageTextColor As Color
        Get
            Return _textColor
        End Get
        Set(value As Color)
            _textColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' Below this size there is no room for the track and the label, so nothing is painted.
        If ClientSize.Width < 60 OrElse ClientSize.Height < 12 Then
            Return
        End If

        e.Graphics.Clear(BackColor)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality


        Dim thumbWidth As Integer = 6
        ' The right end of the track leaves 42 px for the label, a 7 px gap and half the handle.
        ' At the default width of 126, the track runs from x 10 to 71.
        Dim storedTrackRight As Integer = ClientSize.Width - 42 - 7 - thumbWidth
        ' Stops drawing when the track would have no length.
        If storedTrackRight <= 4 + thumbWidth Then
            Return
        End If

        Dim centerY As Integer = ClientSize.Height \ 2
        Using trackPen As New Pen(_trackColor, 2)
            trackPen.StartCap = LineCap.Round
            trackPen.EndCap = LineCap.Round
            e.Graphics.DrawLine(trackPen, 4 + thumbWidth, centerY, storedTrackRight, centerY)
        End Using

        Dim range As Integer = System.Math.Max(1, _maximum - _minimum)
        Dim ratio As Double = CDbl(_value - _minimum) / range
        ' The handle position is found by linear interpolation along the track. At width 126 with
        ' range 50..200 and value 100, ratio = 50/150, so handleX = 10 + round(61 × 0.333) = 30.
        Dim handleX As Integer = 4 + thumbWidth + CInt(System.Math.Round((storedTrackRight - 4 - thumbWidth) * ratio, MidpointRounding.AwayFromZero))
        ' The 12×12 circle is centred on handleX and centerY.
        Dim handleRectangle As New Rectangle(handleX - thumbWidth, centerY - thumbWidth, 12, 12)
        ' While the mouse hovers or drags, a fixed lighter blue replaces HandleColor.
        Dim currentHandleColor As Color = If(_isMouseOver OrElse _isDragging, Color.FromArgb(88, 192, 250), Me._handleColor)

        Using handleBrush As New SolidBrush(currentHandleColor)
            e.Graphics.FillEllipse(handleBrush, handleRectangle)
        End Using
        Using handleBorderPen As New Pen(_handleBorderColor, 1)
            e.Graphics.DrawEllipse(handleBorderPen, handleRectangle)
        End Using

        Dim storedTextRectangle As New Rectangle(storedTrackRight + 7, 0, 42, ClientSize.Height)
        TextRenderer.DrawText(e.Graphics, $"{_value}%", _percentageFont, storedTextRectangle, _textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)

    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Takes focus so the keyboard handlers apply after a click, and captures the mouse so the
        ' drag keeps updating outside the bounds.
        Focus()
        _isDragging = True
        Capture = True
        ' A click jumps the value straight to the pointer instead of stepping toward it.
        UpdateValueFromMouseX(e.X)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If _isDragging Then
            UpdateValueFromMouseX(e.X)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        _isDragging = False
        Capture = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)

        _isMouseOver = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)

        _isMouseOver = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        Select Case e.KeyCode
            Case Keys.Left, Keys.Down
                ' Moving past either end is safe because the Value setter clamps the result.
                Value -= _smallChange
                e.Handled = True
            Case Keys.Right, Keys.Up
                Value += _smallChange
                e.Handled = True
            Case Keys.Home
                Value = _minimum
                e.Handled = True
            Case Keys.[End]
                Value = _maximum
                e.Handled = True
        End Select
    End Sub

    Private Sub UpdateValueFromMouseX(mouseX As Integer)
        Dim thumbWidth As Integer = 6
        Dim trackLeft As Integer = 4 + thumbWidth
        ' Must match the geometry in OnPaint so the handle lands under the pointer.
        Dim trackRight As Integer = ClientSize.Width - 42 - 7 - thumbWidth

        If trackRight <= trackLeft Then
            Return
        End If

        ' The pointer is clamped to the track and turned into a 0..1 ratio. At width 126 and x =
        ' 40: (40−10)/61 ≈ 0.492, 150 × 0.492 ≈ 73.8, which rounds to 74, giving 124, which snaps
        ' to 125.
        Dim ratio As Double = CDbl(System.Math.Max(trackLeft, System.Math.Min(trackRight, mouseX)) - trackLeft) / (trackRight - trackLeft)
        Value = _minimum + CInt(System.Math.Round((_maximum - _minimum) * ratio, MidpointRounding.AwayFromZero))
    End Sub

    Private Function SnapValue(requestedValue As Integer) As Integer
        ' The offset from _minimum is rounded to the nearest whole number of steps, with halves
        ' rounded away from zero.
        Dim offset As Integer = CInt(System.Math.Round(CDbl(requestedValue - _minimum) / _smallChange, MidpointRounding.AwayFromZero)) * _smallChange
        Return System.Math.Max(_minimum, System.Math.Min(_maximum, _minimum + offset))
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Only the font is created by this control.
            _percentageFont.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class
