' Shows a circular slot that can hold one tool image, with a lighter fill while the pointer
' hovers. SetToolbox records the tool kind and image and repaints. OnPaint draws the circle and,
' if an image is present, draws it scaled to fit 66% of the circle's diameter and centred. The
' slot owns its image: it disposes the previous one in SetToolbox and the current one in Dispose.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Friend NotInheritable Class OMRToolboxShelfSlot
    Inherits Control

    ''' <summary>
    ''' Stays None until SetToolbox assigns a kind. ToolKind exposes it read-only.
    ''' </summary>
    Private _toolKind As OMRToolboxShelfToolKind = OMRToolboxShelfToolKind.None
    ''' <summary>
    ''' Owned by the slot. It is disposed when replaced and when the control is disposed.
    ''' </summary>
    Private _toolImage As Image
    Private _hovering As Boolean

    Private Shared ReadOnly EmptyFillColor As Color = Color.FromArgb(235, 235, 228)
    Private Shared ReadOnly HoverFillColor As Color = Color.FromArgb(248, 248, 242)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(82, 84, 88)

    Public ReadOnly Property ToolKind() As OMRToolboxShelfToolKind
        Get
            Return _toolKind
        End Get
    End Property

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.UserPaint, True)
        Me.BackColor = Color.FromArgb(69, 71, 76)
        Me.TabStop = False
    End Sub

    ''' <summary>
    ''' Ownership of imageValue passes to the slot, and it is disposed on the next SetToolbox call
    ''' or on Dispose. Passing Nothing leaves an empty slot that draws only the circle.
    ''' </summary>
    Public Sub SetToolbox(ByVal toolKindValue As OMRToolboxShelfToolKind,
                          ByVal imageValue As Image)
        If _toolImage IsNot Nothing Then
            _toolImage.Dispose()
            _toolImage = Nothing
        End If
        _toolKind = toolKindValue
        _toolImage = imageValue
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        _hovering = True
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hovering = False
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        ' The diameter is the smaller side minus 2 so the 1-pixel border fits, and at least 1. For
        ' example, a 40x36 client gives 34, and bounds at x 3, y 1.
        Dim slotDiameter As Integer = Math.Max(1, Math.Min(Me.ClientSize.Width, Me.ClientSize.Height) - 2)
        Dim slotBounds As New Rectangle((Me.ClientSize.Width - slotDiameter) \ 2,
                                        (Me.ClientSize.Height - slotDiameter) \ 2,
                                        slotDiameter,
                                        slotDiameter)

        ' Hover swaps in the lighter fill. The circle itself is the same whether the slot is
        ' filled or empty.
        Using fillBrush As New SolidBrush(If(_hovering, HoverFillColor, EmptyFillColor))
            e.Graphics.FillEllipse(fillBrush, slotBounds)
        End Using

        Using borderPen As New Pen(BorderColor, 1.0F)
            e.Graphics.DrawEllipse(borderPen, slotBounds)
        End Using

        ' An empty slot shows only the circle.
        If _toolImage Is Nothing Then
            Return
        End If

        ' The image fits a square of 66% of the diameter. For example, a diameter of 34 gives
        ' CInt(22.44) = 22. A 64x32 image then scales by min(22/64, 22/32) = 0.34375, giving
        ' 22x11, placed at x 9, y 12 in a 40x36 client.
        Dim targetSize As Integer = Math.Max(1, CInt(slotDiameter * 0.66))
        ' Math.Max(1, ...) protects against dividing by a zero image dimension.
        Dim scaleX As Double = CDbl(targetSize) / Math.Max(1, _toolImage.Width)
        Dim scaleY As Double = CDbl(targetSize) / Math.Max(1, _toolImage.Height)
        Dim scale As Double = Math.Min(scaleX, scaleY)

        Dim drawWidth As Integer = Math.Max(1, CInt(_toolImage.Width * scale))
        Dim drawHeight As Integer = Math.Max(1, CInt(_toolImage.Height * scale))
        Dim drawBounds As New Rectangle((Me.ClientSize.Width - drawWidth) \ 2,
                                        (Me.ClientSize.Height - drawHeight) \ 2,
                                        drawWidth,
                                        drawHeight)

        ' The whole source image, in pixels, is drawn into drawBounds.
        e.Graphics.DrawImage(_toolImage, drawBounds, 0, 0, _toolImage.Width, _toolImage.Height, GraphicsUnit.Pixel)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only the explicit dispose path frees the image, since the image is itself a managed
        ' disposable object.
        If disposing Then
            If _toolImage IsNot Nothing Then
                _toolImage.Dispose()
                _toolImage = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
