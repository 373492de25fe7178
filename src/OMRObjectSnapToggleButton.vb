' Paints a toggle whose fill colour depends only on IsActive, drawn darker while pressed and
' lighter while hovered, with an optional icon scaled to about 72 percent of the button and
' centred. The mouse overrides only track hover and press state and repaint; changing IsActive is
' left to the owner, and the button takes ownership of any image assigned to ToolImage.
Imports System.Drawing.Drawing2D

''' <summary>
''' Draws the fixed-color snap toggle button.
''' </summary>
Friend NotInheritable Class OMRObjectSnapToggleButton
    Inherits Control

    Private _toolImage As Image
    Private _isActive As Boolean
    Private _isHovered As Boolean
    Private _isPressed As Boolean

    Private Shared ReadOnly SnapDisabledColor As Color = Color.FromArgb(48, 146, 70)
    Private Shared ReadOnly SnapEnabledColor As Color = Color.FromArgb(192, 55, 55)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Cursor = Cursors.Hand
        TabStop = False
    End Sub

    ''' <summary>
    ''' Assigning a different image disposes the previous one, so callers must not use the old image
    ''' afterwards; assigning the same reference does nothing.
    ''' </summary>
    Public Property ToolImage As Image
        Get
            Return _toolImage
        End Get
        Set(value As Image)
            If Not Object.ReferenceEquals(_toolImage, value) Then
                If _toolImage IsNot Nothing Then
                    _toolImage.Dispose()
                End If

                _toolImage = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If _isActive <> value Then
                _isActive = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _isHovered = True
        Invalidate()
    End Sub

    ''' <summary>
    ''' Leaving also clears the pressed state, so moving off while holding the button shows it
    ''' unpressed.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isHovered = False
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _isPressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            _isPressed = False
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality

        Dim fullBounds As New Rectangle(0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        ' Pressed shading wins over hover; the outline is always the base colour darkened by 35
        ' percent, so it does not change with hover or press.
        Dim baseColor As Color = If(_isActive, SnapEnabledColor, SnapDisabledColor)
        Dim fillColor As Color = baseColor

        If _isPressed Then
            fillColor = ControlPaint.Dark(baseColor, 0.16F)
        ElseIf _isHovered Then
            fillColor = ControlPaint.Light(baseColor, 0.12F)
        End If

        Using backgroundBrush As New SolidBrush(fillColor)
            e.Graphics.FillRectangle(backgroundBrush, fullBounds)
        End Using

        Using outlinePen As New Pen(ControlPaint.Dark(baseColor, 0.35F), 1.0F)
            e.Graphics.DrawRectangle(outlinePen, fullBounds)
        End Using

        ' Buttons of 4 pixels or less on either side draw only the fill and outline.
        If _toolImage Is Nothing OrElse ClientSize.Width <= 4 OrElse ClientSize.Height <= 4 Then
            Return
        End If

        ' For a 32x32 button and a 64x48 image the target is 23x23, the ratio is min(23/64, 23/48)
        ' = 0.359, and the image is drawn 23x17 at (4, 7), keeping its aspect ratio.
        Dim targetWidth As Integer = Math.Max(1, CInt(Math.Round(ClientSize.Width * 0.72)))
        Dim targetHeight As Integer = Math.Max(1, CInt(Math.Round(ClientSize.Height * 0.72)))
        Dim scaleRatio As Double = Math.Min(targetWidth / CDbl(Math.Max(1, _toolImage.Width)), targetHeight / CDbl(Math.Max(1, _toolImage.Height)))
        Dim drawWidth As Integer = Math.Max(1, CInt(Math.Round(_toolImage.Width * scaleRatio)))
        Dim drawHeight As Integer = Math.Max(1, CInt(Math.Round(_toolImage.Height * scaleRatio)))
        Dim drawBounds As New Rectangle((ClientSize.Width - drawWidth) \ 2, (ClientSize.Height - drawHeight) \ 2, drawWidth, drawHeight)
        e.Graphics.DrawImage(_toolImage, drawBounds, 0, 0, _toolImage.Width, _toolImage.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Disposing the button also disposes the image it owns.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _toolImage IsNot Nothing Then
            _toolImage.Dispose()
            _toolImage = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub
End Class
