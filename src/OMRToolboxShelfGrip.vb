' Draws three short parallel grip lines, 3 pixels apart, across the middle of the control. In
' Vertical orientation they run horizontally across the width. Otherwise they run vertically down
' the height. Changing GripOrientation only repaints when the value actually differs. The control
' sets StandardClick and StandardDoubleClick, so it raises click events.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Friend NotInheritable Class OMRToolboxShelfGrip
    Inherits Control

    Private _orientation As OMRToolboxShelfOrientation = OMRToolboxShelfOrientation.Vertical

    Public Property GripOrientation() As OMRToolboxShelfOrientation
        Get
            Return _orientation
        End Get
        Set(ByVal value As OMRToolboxShelfOrientation)
            ' Skipping an unchanged value avoids a needless repaint.
            If _orientation = value Then
                Return
            End If
            _orientation = value
            Me.Invalidate()
        End Set
    End Property

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.ResizeRedraw Or
                    ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.StandardClick Or
                    ControlStyles.StandardDoubleClick Or
                    ControlStyles.UserPaint, True)
        ' This dark fill is what shows between the grip lines.
        Me.BackColor = Color.FromArgb(58, 60, 65)
        Me.TabStop = False
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Using gripPen As New Pen(Color.FromArgb(135, 137, 142), 1.0F)
            If _orientation = OMRToolboxShelfOrientation.Vertical Then
                Dim y As Integer = Me.ClientSize.Height \ 2
                ' Offsets -3, 0 and 3 give three lines. For example, a height of 20 puts them at y
                ' 7, 10 and 13, spanning x from 3 to width-4.
                For offset As Integer = -3 To 3 Step 3
                    ' Math.Max keeps the end point from falling left of the start on controls
                    ' narrower than 7 pixels.
                    e.Graphics.DrawLine(gripPen, 3, y + offset, Math.Max(3, Me.ClientSize.Width - 4), y + offset)
                Next
            Else
                Dim x As Integer = Me.ClientSize.Width \ 2
                For offset As Integer = -3 To 3 Step 3
                    ' Same three-line pattern turned sideways, centred on the width and spanning y
                    ' from 3 to height-4.
                    e.Graphics.DrawLine(gripPen, x + offset, 3, x + offset, Math.Max(3, Me.ClientSize.Height - 4))
                Next
            End If
        End Using
    End Sub

End Class
