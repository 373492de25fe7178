' Paints one toolbox button whose background follows a fixed priority of pressed, then active,
' then hovered, then the normal fill, and draws an icon fitted inside a 4-pixel inset. Owners set
' IsActive and NormalFillColor; the mouse overrides only track hover and press and repaint, and
' clicks reach subscribers through the standard Click event enabled in the constructor. Images
' given to ToolImage are owned by the button and disposed when replaced or when the button is
' disposed.
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D

''' <summary>
''' Draws a single tool button with hover, active, and pressed states.
''' </summary>
Friend NotInheritable Class OMRObjectToolboxButton
    Inherits Control

    Private _toolImage As Image
    Private _isActive As Boolean = False
    Private _hovering As Boolean = False
    Private _pressed As Boolean = False
    ''' <summary>
    ''' The normal background, also copied to BackColor whenever it changes through the property.
    ''' </summary>
    Private _normalFillColor As Color = DefaultNormalFillColor
    Private Shared ReadOnly DefaultNormalFillColor As Color = Color.FromArgb(76, 78, 83)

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

    ''' <summary>
    ''' An empty colour resets to the default, and colours are compared by ARGB, so setting an equal
    ''' colour from another source neither changes BackColor nor repaints.
    ''' </summary>
    Public Property NormalFillColor As Color
        Get
            Return _normalFillColor
        End Get
        Set(value As Color)
            If value.IsEmpty Then
                value = DefaultNormalFillColor
            End If

            If _normalFillColor.ToArgb <> value.ToArgb Then
                _normalFillColor = value
                BackColor = value
                Invalidate()
            End If
        End Set
    End Property

    Public Sub New()
        ' StandardClick lets a left press and release raise Click.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.StandardClick, True)
        BackColor = DefaultNormalFillColor
        TabStop = False
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _hovering = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hovering = False
        _pressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _pressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            _pressed = False
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        Dim fillColor As Color
        If _pressed Then
            ' The default fill uses fixed pressed and hover shades; a custom fill gets its shades
            ' by darkening 12 percent or lightening 10 percent.
            If _normalFillColor.ToArgb = DefaultNormalFillColor.ToArgb Then
                fillColor = Color.FromArgb(58, 60, 64)
            Else
                fillColor = ControlPaint.Dark(_normalFillColor, 0.12F)
            End If
        ElseIf _isActive Then
            ' Active uses one fixed colour whatever the normal fill, but a press still overrides
            ' it while held.
            fillColor = Color.FromArgb(78, 111, 137)
        ElseIf _hovering Then
            If _normalFillColor.ToArgb = DefaultNormalFillColor.ToArgb Then
                fillColor = Color.FromArgb(88, 90, 96)
            Else
                fillColor = ControlPaint.Light(_normalFillColor, 0.1F)
            End If
        Else
            fillColor = _normalFillColor
        End If

        Using backgroundBrush As New SolidBrush(fillColor)
            e.Graphics.FillRectangle(backgroundBrush, ClientRectangle)
        End Using

        ' Active buttons also get a brighter border that is 1.5 pixels wide instead of 1.
        Dim borderColor As Color = If(_isActive, Color.FromArgb(0, 174, 239), Color.FromArgb(50, 52, 56))
        Using borderPen As New Pen(borderColor, If(_isActive, 1.5F, 1.0F))
            e.Graphics.DrawRectangle(borderPen, 0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        End Using

        If _toolImage IsNot Nothing Then
            ' For a 40x40 button the icon area is (4, 4, 32, 32), and a 16x24 image scales by
            ' min(2, 1.33) to 21x32 at (9, 4).
            Dim imageBounds As New Rectangle(4, 4, Math.Max(1, ClientSize.Width - 8), Math.Max(1, ClientSize.Height - 8))
            Dim drawingBounds As Rectangle = FitImage(_toolImage.Size, imageBounds)
            e.Graphics.DrawImage(_toolImage, drawingBounds)
        End If
    End Sub

    ''' <summary>
    ''' Scales sourceSize uniformly to fit targetRectangle and centres it, keeping each side at
    ''' least 1; a zero or negative source size returns the whole target.
    ''' </summary>
    Private Shared Function FitImage(sourceSize As Size, targetRectangle As Rectangle) As Rectangle
        If sourceSize.Width <= 0 OrElse sourceSize.Height <= 0 Then
            Return targetRectangle
        End If

        Dim scaleRatio As Double = Math.Min(targetRectangle.Width / CDbl(sourceSize.Width), targetRectangle.Height / CDbl(sourceSize.Height))
        Dim drawWidth As Integer = Math.Max(1, CInt(Math.Round(sourceSize.Width * scaleRatio)))
        Dim drawHeight As Integer = Math.Max(1, CInt(Math.Round(sourceSize.Height * scaleRatio)))
        Return New Rectangle(targetRectangle.Left + (targetRectangle.Width - drawWidth) \ 2, targetRectangle.Top + (targetRectangle.Height - drawHeight) \ 2, drawWidth, drawHeight)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _toolImage IsNot Nothing Then
            _toolImage.Dispose()
            _toolImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
