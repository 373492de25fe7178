' Paints a drag handle of three parallel lines across the middle of the control, horizontal or
' vertical according to GripOrientation. Setting a new orientation repaints, and ResizeRedraw
' keeps the lines centred when the control is resized.
Imports System.Drawing.Drawing2D

''' <summary>
''' Draws grip lines at the start of a dockable toolbar strip.
''' </summary>
Friend NotInheritable Class OMRToolBarGrip
    Inherits Control

    Private _gripOrientation As OMRToolBarOrientation = OMRToolBarOrientation.Horizontal

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        BackColor = Color.FromArgb(61, 63, 68)
    End Sub

    Public Property GripOrientation As OMRToolBarOrientation
        Get
            Return _gripOrientation
        End Get
        Set(value As OMRToolBarOrientation)
            ' Invalidates only on a real change, which avoids needless repaints.
            If _gripOrientation <> value Then
                _gripOrientation = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using pen As New Pen(Color.FromArgb(150, 153, 160), 1.0F)
            If _gripOrientation = OMRToolBarOrientation.Horizontal Then
                Dim center As Integer = ClientSize.Height \ 2
                ' Offsets -2, 0 and 2 give three lines two pixels apart around the centre. A
                ' height of 20 gives y = 8, 10 and 12. Each line runs from x = 7 to Width - 8, and
                ' Math.Max stops the end from falling before the start on narrow controls.
                For offset As Integer = -2 To 2 Step 2
                    e.Graphics.DrawLine(pen, 7, center + offset, Math.Max(7, ClientSize.Width - 8), center + offset)
                Next
            Else
                ' The vertical case mirrors the horizontal one, with the lines spaced around the
                ' horizontal centre and inset 7 and 8 pixels from the top and bottom.
                Dim center As Integer = ClientSize.Width \ 2
                For offset As Integer = -2 To 2 Step 2
                    e.Graphics.DrawLine(pen, center + offset, 7, center + offset, Math.Max(7, ClientSize.Height - 8))
                Next
            End If
        End Using
    End Sub
End Class
