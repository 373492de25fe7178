''' <summary>
''' Maps a pixel point on a rendered target back to page millimetres by subtracting the page offset
''' and dividing by the pixel-per-millimetre scale, refusing points outside the page. The geometry
''' classes hold per-question row rectangles and bubble rectangles; OMRRenderGeometry keeps both a
''' list of rows, each with its own bubbles, and a separate flat bubble list.
''' </summary>
Friend Structure OMRPageTransform
    Public Property PixelsPerMillimeter As Single
    Public Property OffsetX As Single
    Public Property OffsetY As Single
    Public Property PageBoundsPixels As RectangleF

    Public Function TryTargetPointToMillimeters(ByVal targetPoint As PointF,
                                                ByRef pagePointMillimeters As PointF) As Boolean
        pagePointMillimeters = PointF.Empty
        ' A zero or negative scale would make the division meaningless, so it fails here.
        ' RectangleF.Contains includes the left and top edges but excludes the right and bottom
        ' ones.
        If PixelsPerMillimeter <= 0.0F OrElse Not PageBoundsPixels.Contains(targetPoint) Then Return False

        ' Example: OffsetX 50 and scale 4 map pixel X 130 to (130 - 50) / 4 = 20 mm.
        pagePointMillimeters = New PointF((targetPoint.X - OffsetX) / PixelsPerMillimeter,
                                          (targetPoint.Y - OffsetY) / PixelsPerMillimeter)
        Return True
    End Function
End Structure

Friend NotInheritable Class OMRBubbleGeometry
    Public Property QuestionNumber As Integer
    Public Property OptionNumber As Integer
    Public Property BoundsMm As RectangleF
    Public Property Shape As OMRBubbleShape
End Class

Friend NotInheritable Class OMRQuestionRowGeometry
    Public Property QuestionNumber As Integer
    Public Property RowBoundsMm As RectangleF
    Public Property QuestionNumberBoundsMm As RectangleF
    Public Property Block As OMRQuestionBlockLayoutItem
    Public Property Bubbles As New List(Of OMRBubbleGeometry)
End Class

Friend NotInheritable Class OMRRenderGeometry
    ''' <summary>
    ''' Only the list references are fixed; callers still add and remove items.
    ''' </summary>
    Public ReadOnly Property QuestionRows As New List(Of OMRQuestionRowGeometry)
    Public ReadOnly Property Bubbles As New List(Of OMRBubbleGeometry)
End Class
