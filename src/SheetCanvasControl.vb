' Sets up a control that paints itself with buffered, resize-aware drawing on a fixed light
' backdrop.
Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class SheetCanvasControl
    Inherits Control

    Public Sub New()
        ' These flags route all painting through the paint message with double buffering and
        ' repaint the control whenever it is resized.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)

        ' UpdateStyles applies the style flags just set to the control right away.
        UpdateStyles()
        BackColor = System.Drawing.Color.FromArgb(&HEC, &HEF, &HF3)
    End Sub

End Class
