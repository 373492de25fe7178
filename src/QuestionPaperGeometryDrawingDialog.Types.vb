' Nested types for a geometry drawing dialog: enumerations choosing the tool, stroke pattern,
' curve style, end heads and handle look; a panel that paints double-buffered without erasing its
' background; extra state kept per shape; and a record that pairs an annotated angle with the
' label and arc rectangles used to hit-test it.
Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    Private Enum GeometryTool
        Line
        Ruler
        Protractor
        RectangleShape
        Ellipse
        Triangle
        Circle
        Square
        Diamond
        Text
    End Enum

    Private Enum GeometryLineStyle
        Solid
        Dashed
        Dotted
    End Enum

    Private Enum GeometryCurveStyle
        Straight
        Smooth
        Sharp
    End Enum

    Private Enum GeometryHeadStyle
        None
        Arrow
        Circle
        Square
    End Enum

    Private Enum GeometryHeadPlacement
        None
        Start
        EndPoint
        Both
    End Enum

    Private Enum GeometryHandleStyle
        FilledCircle
        HollowCircle
        [Square]
        Arrow
    End Enum

    Private NotInheritable Class BufferedDrawingPanel
        Inherits Panel

        Public Sub New()
            ' Together these styles send every repaint through the owner-drawn paint pass into an
            ' off-screen buffer, and a resize triggers a full repaint.
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
            DoubleBuffered = True
            UpdateStyles()
        End Sub

        ''' <summary>
        ''' Left empty so the background is never erased in a separate pass, which avoids flicker;
        ''' the paint pass must therefore cover the whole client area itself.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        End Sub
    End Class

    Partial Private NotInheritable Class GeometryShape
        Public Property TextFontSize As Single

        Public Property IsClosed As Boolean

        Public Property SmoothControlPointIndex As Integer

        ''' <summary>
        ''' These read-only lists are created with the shape and cannot be replaced, only filled or
        ''' cleared.
        ''' </summary>
        Public ReadOnly Property HiddenAngleLabels As New List(Of Boolean)

        Public ReadOnly Property HiddenCircleAngleLabels As New List(Of Boolean)

        Public Property HiddenClosedStartAngle As Boolean

        Public ReadOnly Property ControlPoints As New List(Of PointF)
    End Class

    Private NotInheritable Class AngleAnnotationHitTarget
        Public Property Shape As GeometryShape

        Public Property VertexIndex As Integer

        Public Property IsCircleAnnotation As Boolean

        Public Property CircleAnnotationIndex As Integer

        Public Property LabelBounds As RectangleF

        Public Property ArcBounds As RectangleF
    End Class
End Class
