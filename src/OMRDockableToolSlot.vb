' Paints an inert filler cell using the idle fill and border colours of OMRDockableToolButton,
' with no image, state, transparency or mouse handling.
Imports System.Drawing.Drawing2D

''' <summary>
''' Paints an empty grey slot in a dockable tool strip.
''' </summary>
Friend NotInheritable Class OMRDockableToolSlot
    Inherits Control

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        BackColor = Color.FromArgb(75, 77, 82)
        Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Inset by one pixel so the right and bottom border stays visible. Math.Max guards
        ' zero-size controls.
        Dim outline = New Rectangle(0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        Using brush As New SolidBrush(Color.FromArgb(86, 88, 94))
            e.Graphics.FillRectangle(brush, outline)
        End Using
        Using pen As New Pen(Color.FromArgb(55, 57, 62), 1.0F)
            e.Graphics.DrawRectangle(pen, outline)
        End Using
    End Sub
End Class
