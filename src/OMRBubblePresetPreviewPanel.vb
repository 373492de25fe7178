''' <summary>
''' A panel set up for double-buffered custom painting that repaints whenever it is resized.
''' </summary>
Friend NotInheritable Class OMRBubblePresetPreviewPanel
    Inherits Panel

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        UpdateStyles()
    End Sub
End Class
