' A small flat button that paints a rounded horizontal bar on a state-coloured square with a dark
' border. Mouse enter and leave toggle a hover flag. Enabled changes also trigger a repaint, so
' OnPaint always reflects the current state. The bar length scales with the smaller side of the
' control and never drops below 6 pixels. The control only draws. Clicks come through the base
' Control events.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Friend NotInheritable Class OMRToolboxShelfMinusButton
    Inherits Control

    ''' <summary>
    ''' Set on mouse enter and cleared on leave. OnPaint reads it to pick the lighter hover fill.
    ''' </summary>
    Private _hovering As Boolean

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

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Repaint so the greyed disabled colours appear or disappear immediately.
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim backgroundColor As Color
        ' The disabled state wins over hover, so a disabled button never lights up under the
        ' mouse.
        If Not Me.Enabled Then
            backgroundColor = Color.FromArgb(72, 74, 79)
        ElseIf _hovering Then
            backgroundColor = Color.FromArgb(94, 96, 102)
        Else
            backgroundColor = Color.FromArgb(82, 84, 90)
        End If

        Using backgroundBrush As New SolidBrush(backgroundColor)
            e.Graphics.FillRectangle(backgroundBrush, Me.ClientRectangle)
        End Using

        Using borderPen As New Pen(Color.FromArgb(48, 50, 54), 1.0F)
            ' The size is reduced by 1 because DrawRectangle outlines one pixel beyond width and
            ' height, which would clip the right and bottom edges. Math.Max keeps it non-negative
            ' on a zero-size control.
            e.Graphics.DrawRectangle(borderPen,
                                     0,
                                     0,
                                     Math.Max(0, Me.ClientSize.Width - 1),
                                     Math.Max(0, Me.ClientSize.Height - 1))
        End Using

        ' The bar is 34% of the smaller side, at least 6. For example, a 30x24 button gives
        ' 24*0.34 = 8.16. A 10x10 button gives 3.4, which is raised to 6.
        Dim iconSize As Single = CSng(Math.Max(6.0R, Math.Min(Me.ClientSize.Width, Me.ClientSize.Height) * 0.34R))
        Dim centerX As Single = Me.ClientSize.Width / 2.0F
        Dim centerY As Single = Me.ClientSize.Height / 2.0F
        ' Disabled buttons draw a muted grey bar instead of WhiteSmoke.
        Dim lineColor As Color = If(Me.Enabled, Color.WhiteSmoke, Color.FromArgb(130, 132, 136))

        Using iconPen As New Pen(lineColor, 2.0F)
            ' Round caps soften the ends of the 2-pixel stroke.
            iconPen.StartCap = LineCap.Round
            iconPen.EndCap = LineCap.Round

            e.Graphics.DrawLine(iconPen, centerX - iconSize / 2.0F, centerY, centerX + iconSize / 2.0F, centerY)
        End Using
    End Sub

End Class
