' Paints three grip lines two pixels apart across the centre of a bar, horizontal when the bar is
' at least as wide as it is tall and vertical otherwise.
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D

''' <summary>
''' Draws the small grip lines of a toolbox bar.
''' </summary>
Friend NotInheritable Class OMRObjectToolboxGrip
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.FromArgb(61, 63, 68)
        TabStop = False
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Using dotPen As New Pen(Color.FromArgb(135, 138, 143), 1.0F)
            If Width >= Height Then
                Dim centerY As Integer = Height \ 2
                For offsetIndex As Integer = -2 To 2 Step 2
                    ' Lines run from 7 pixels in to 8 pixels before the far end; on a 40x12 grip
                    ' they sit at y 4, 6 and 8 from x 7 to 32, and Max(7, ...) turns a bar that is
                    ' too short into a zero-length line.
                    e.Graphics.DrawLine(dotPen, 7, centerY + offsetIndex, Math.Max(7, Width - 8), centerY + offsetIndex)
                Next
            Else
                Dim centerX As Integer = Width \ 2
                For offsetIndex As Integer = -2 To 2 Step 2
                    e.Graphics.DrawLine(dotPen, centerX + offsetIndex, 7, centerX + offsetIndex, Math.Max(7, Height - 8))
                Next
            End If
        End Using
    End Sub
End Class
