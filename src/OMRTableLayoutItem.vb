' Holds the settable state of one table drawn on the sheet: its millimeter bounding box, grid
' size, cell fill order, line and fill styling, font and text layout, and visibility and stacking
' order. Every member is an auto-property with a default value and no logic, so nothing here ties
' the cell texts to the grid size or checks ranges.
Imports Microsoft.Web.WebView2.WinForms

' One layout table item
Public Class OMRTableLayoutItem

    ''' <summary>
    ''' A fresh hex GUID without hyphens is generated for each instance.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Table"
    Public Property LeftMm As Double = 20.0
    Public Property TopMm As Double = 20.0
    Public Property WidthMm As Double = 90.0
    Public Property HeightMm As Double = 45.0
    ''' <summary>
    ''' The 3 × 3 default gives 9 cells, but neither count is validated, so zero or negative values
    ''' are accepted.
    ''' </summary>
    Public Property RowCount As Integer = 3
    Public Property ColumnCount As Integer = 3
    Public Property Orientation As OMRTableOrientation = OMRTableOrientation.Vertical
    Public Property FillDirection As OMRTableFillDirection = OMRTableFillDirection.AcrossThenDown
    Public Property HorizontalOrder As OMRTableHorizontalOrder = OMRTableHorizontalOrder.LeftToRight
    ''' <summary>
    ''' Each instance starts with its own empty list that is not sized from RowCount × ColumnCount,
    ''' so it may hold fewer or more entries than the grid has cells.
    ''' </summary>
    Public Property CellTexts As New List(Of String)()
    ''' <summary>
    ''' By default the outer border (0.35 mm) is drawn thicker than the inner grid lines (0.2 mm).
    ''' </summary>
    Public Property OuterLineWidthMm As Double = 0.35
    Public Property InnerLineWidthMm As Double = 0.2
    Public Property LineStyle As OMRLineStyle = OMRLineStyle.Solid
    Public Property LineColorArgb As Integer = Drawing.Color.Black.ToArgb()
    Public Property FillEnabled As Boolean = False
    Public Property FillColorArgb As Integer = Drawing.Color.White.ToArgb()
    Public Property FontFamily As String = "Segoe UI"
    ''' <summary>
    ''' The font size is in points, while every geometry value in this class is in millimeters.
    ''' </summary>
    Public Property FontSizePt As Double = 10.0
    Public Property IsBold As Boolean = False
    Public Property IsItalic As Boolean = False
    Public Property TextColorArgb As Integer = Drawing.Color.Black.ToArgb()
    Public Property TextDirection As OMRTextDirection = OMRTextDirection.LeftToRight
    Public Property AutoFitText As Boolean = False
    Public Property HorizontalAlignment As OMRTableHorizontalAlignment = OMRTableHorizontalAlignment.Center
    Public Property VerticalAlignment As OMRTableVerticalAlignment = OMRTableVerticalAlignment.Middle
    Public Property CellPaddingMm As Double = 1.0
    ''' <summary>
    ''' Opacity defaults to 100, and no range is enforced on set.
    ''' </summary>
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0

End Class
