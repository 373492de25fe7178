Imports System.Drawing

Public Class OMRLineLayoutItem
    ''' <summary>
    ''' Each new item gets a fresh Guid as 32 hex digits without hyphens.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Line"
    Public Property StartXmm As Double = 20
    Public Property StartYmm As Double = 20
    Public Property EndXmm As Double = 80
    Public Property EndYmm As Double = 20
    Public Property StrokeColorArgb As Integer = Color.Black.ToArgb()
    Public Property StrokeWidthMm As Double = 0.35
    Public Property LineStyle As OMRLineStyle = OMRLineStyle.Solid
    Public Property LineType As OMRLineType = OMRLineType.SingleLine
    Public Property DoubleLineGapMm As Double = 1.0
    Public Property StartCap As OMRLineCapStyle = OMRLineCapStyle.None
    Public Property EndCap As OMRLineCapStyle = OMRLineCapStyle.None
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0
End Class
