' A circular button whose glyph shows the AllToolboxesParked state as two chevrons. When parked,
' the chevrons point outward from the centre. Otherwise they point inward toward it. The fill is
' the hover colour while the pointer is over the button, else a tinted active colour when parked,
' else the normal colour. OnPaint draws the circle and border, then DrawToggleGlyph sizes the
' chevrons from the circle bounds. DrawChevron draws each chevron as a shaft plus two barbs.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Friend NotInheritable Class OMRToolboxShelfToggleButton
    Inherits Control

    Private _hovering As Boolean
    ''' <summary>
    ''' Set through AllToolboxesParked. It drives both the fill colour and the direction of the
    ''' chevrons.
    ''' </summary>
    Private _allToolboxesParked As Boolean

    Private Shared ReadOnly NormalFillColor As Color = Color.FromArgb(235, 235, 228)
    Private Shared ReadOnly HoverFillColor As Color = Color.FromArgb(248, 248, 242)
    Private Shared ReadOnly ActiveFillColor As Color = Color.FromArgb(218, 226, 235)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(82, 84, 88)
    Private Shared ReadOnly GlyphColor As Color = Color.FromArgb(72, 74, 80)

    Public Property AllToolboxesParked() As Boolean
        Get
            Return _allToolboxesParked
        End Get
        Set(ByVal value As Boolean)
            ' Unchanged values return early so no repaint is queued.
            If _allToolboxesParked = value Then
                Return
            End If
            _allToolboxesParked = value
            Me.Invalidate()
        End Set
    End Property

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.UserPaint, True)
        Me.BackColor = Color.FromArgb(69, 71, 76)
        Me.TabStop = False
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
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        ' Same circle sizing as the slot control: the smaller side minus 2, at least 1, centred in
        ' the client area.
        Dim slotDiameter As Integer = Math.Max(1, Math.Min(Me.ClientSize.Width, Me.ClientSize.Height) - 2)
        Dim slotBounds As New Rectangle((Me.ClientSize.Width - slotDiameter) \ 2,
                                        (Me.ClientSize.Height - slotDiameter) \ 2,
                                        slotDiameter,
                                        slotDiameter)

        Dim fillColor As Color
        ' Hover is tested first, so while hovered a parked button looks the same as an unparked
        ' one.
        If _hovering Then
            fillColor = HoverFillColor
        ElseIf _allToolboxesParked Then
            fillColor = ActiveFillColor
        Else
            fillColor = NormalFillColor
        End If

        Using fillBrush As New SolidBrush(fillColor)
            e.Graphics.FillEllipse(fillBrush, slotBounds)
        End Using

        Using borderPen As New Pen(BorderColor, 1.0F)
            e.Graphics.DrawEllipse(borderPen, slotBounds)
        End Using

        DrawToggleGlyph(e.Graphics, slotBounds)
    End Sub

    Private Sub DrawToggleGlyph(ByVal graphics As Graphics,
                                ByVal bounds As Rectangle)
        ' The glyph is centred on the circle's bounds, not on the raw client size.
        Dim centerX As Single = bounds.Left + bounds.Width / 2.0F
        Dim centerY As Single = bounds.Top + bounds.Height / 2.0F
        ' For example, a 34-pixel circle gives spread max(5, 8.16) = 8.16, head half-height
        ' max(2.5, 3.06) = 3.06, and inset max(2, 2.04) = 2.04. The minimums keep the glyph
        ' legible on tiny buttons.
        Dim verticalSpread As Single = CSng(Math.Max(5.0R, bounds.Width * 0.24R))
        Dim halfHeadHeight As Single = CSng(Math.Max(2.5R, bounds.Height * 0.09R))
        Dim horizontalInset As Single = CSng(Math.Max(2.0R, bounds.Width * 0.06R))

        Using glyphPen As New Pen(GlyphColor, 1.8F)
            glyphPen.StartCap = LineCap.Round
            glyphPen.EndCap = LineCap.Round
            glyphPen.LineJoin = LineJoin.Round

            ' When parked, each shaft runs from near the centre out to its tip, so the arrows
            ' point away from each other. Otherwise the shafts run from the outside inward, so the
            ' tips meet near the centre.
            If _allToolboxesParked Then
                DrawChevron(graphics, glyphPen, centerX - horizontalInset, centerY, centerX - verticalSpread, centerY, halfHeadHeight, pointsRight:=False)
                DrawChevron(graphics, glyphPen, centerX + horizontalInset, centerY, centerX + verticalSpread, centerY, halfHeadHeight, pointsRight:=True)
            Else
                DrawChevron(graphics, glyphPen, centerX - verticalSpread, centerY, centerX - horizontalInset, centerY, halfHeadHeight, pointsRight:=True)
                DrawChevron(graphics, glyphPen, centerX + verticalSpread, centerY, centerX + horizontalInset, centerY, halfHeadHeight, pointsRight:=False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws a straight shaft from start to tip, then two barbs from the tip. pointsRight only
    ''' decides which side of the tip the barbs trail to. It must agree with the shaft direction for
    ''' the arrow to look right.
    ''' </summary>
    Private Shared Sub DrawChevron(ByVal graphics As Graphics,
                                   ByVal pen As Pen,
                                   ByVal startX As Single,
                                   ByVal startY As Single,
                                   ByVal tipX As Single,
                                   ByVal tipY As Single,
                                   ByVal headHalfHeight As Single,
                                   ByVal pointsRight As Boolean)
        graphics.DrawLine(pen, startX, startY, tipX, tipY)

        ' A right-pointing arrow needs its barbs behind the tip, to its left, hence -1.
        Dim direction As Single = If(pointsRight, -1.0F, 1.0F)
        ' The barb length is a fixed 3.2 pixels, while the barb spread scales with the button.
        Dim headLength As Single = 3.2F
        ' At least 2 pixels of spread so the head never collapses into the shaft.
        Dim verticalOffset As Single = Math.Max(2.0F, headHalfHeight)

        graphics.DrawLine(pen, tipX, tipY, tipX + direction * headLength, tipY - verticalOffset)
        graphics.DrawLine(pen, tipX, tipY, tipX + direction * headLength, tipY + verticalOffset)
    End Sub

End Class
