' Holds the settable state of one shape drawn on the sheet: a millimeter bounding box, border and
' fill styling, visibility and stacking order, and optional answer-map bubble data. Every member
' is an auto-property with a default value and no logic, so nothing here checks ranges or keeps
' related fields consistent with each other.
Imports System.Text.Json
Imports Microsoft.Web.WebView2.WinForms

' Represents a shape instance placed on the sheet.
Public Class OMRShapeLayoutItem

    ''' <summary>
    ''' Each new instance gets its own 32-character hex GUID string (format "N" drops the hyphens),
    ''' so two separately built items never share an Id unless one is assigned.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Shape"

    Public Property ShapeType As OMRShapeType = OMRShapeType.Rectangle

    ' Bounding box position and size are defined in millimeters.
    Public Property LeftMm As Double = 20.0
    Public Property TopMm As Double = 20.0
    Public Property WidthMm As Double = 40.0
    Public Property HeightMm As Double = 25.0

    ''' <summary>
    ''' Colors are stored as packed ARGB integers; opaque black has alpha 255 in the top byte, so
    ''' its stored Int32 value is negative.
    ''' </summary>
    Public Property BorderColorArgb As Integer = Drawing.Color.Black.ToArgb()
    Public Property BorderWidthMm As Double = 0.35
    Public Property BorderEnabled As Boolean = True
    Public Property BorderStyle As OMRLineStyle = OMRLineStyle.Solid

    Public Property FillEnabled As Boolean = False
    Public Property FillColorArgb As Integer = Drawing.Color.White.ToArgb()

    ''' <summary>
    ''' The radius is not clamped against WidthMm or HeightMm here.
    ''' </summary>
    Public Property CornerRadiusMm As Double = 3.0

    ' Number of polygon sides.
    ' This value is meaningful only when ShapeType is Polygon.
    Public Property PolygonSides As Integer = 6

    ''' <summary>
    ''' The default of 100 is the only value given; no range is enforced on set.
    ''' </summary>
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0


    ' Answer-map bubble marker metadata.
    Public Property IsAnswerMapMarker As Boolean = False
    Public Property AnswerMapUsesStandardObjectBehavior As Boolean = False

    ''' <summary>
    ''' These default to zero or empty, and stay that way unless IsAnswerMapMarker is set by other
    ''' code.
    ''' </summary>
    Public Property AnswerMapQuestionNumber As Integer = 0
    Public Property AnswerMapBankQuestionId As Long = 0
    Public Property AnswerMapSheetQuestionNumber As Integer = 0
    Public Property AnswerMapParagraphNumber As Integer = 0
    Public Property AnswerMapQuestionType As String = String.Empty
    Public Property AnswerMapSectionTitle As String = String.Empty

    Public Property AnswerMapOptionKey As String = String.Empty
    Public Property AnswerMapOptionIndex As Integer = 0
    Public Property AnswerMapOptionUnicode As String = String.Empty
    Public Property AnswerMapTag As String = String.Empty
    Public Property AnswerMapOptionCount As Integer = 0

    Public Property AnswerMapBubbleGridId As String = String.Empty
    Public Property AnswerMapBubbleGridName As String = String.Empty
    ''' <summary>
    ''' The default of -1 differs from the zeros around it, so "no bubble" stays distinct from the
    ''' first bubble at index 0.
    ''' </summary>
    Public Property AnswerMapBubbleIndex As Integer = -1

    ''' <summary>
    ''' The center and diameter are stored separately from LeftMm/TopMm/WidthMm/HeightMm and are not
    ''' derived from them here.
    ''' </summary>
    Public Property AnswerMapCenterXmm As Double = 0
    Public Property AnswerMapCenterYmm As Double = 0
    Public Property AnswerMapDiameterMm As Double = 0

    Public Property BubbleCorrectionSourceBubbleId As String = String.Empty
    Public Property BubbleCorrectionSourceBubbleName As String = String.Empty

End Class
