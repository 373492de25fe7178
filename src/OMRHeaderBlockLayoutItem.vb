' Holds the position, size, padding, frame, background and title settings of a sheet header block,
' with lengths in millimetres and colours kept as packed ARGB integers, plus the header's field
' items.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Public Class OMRHeaderBlockLayoutItem
    Public Property IsVisible As Boolean = True
    Public Property LeftMm As Double = 15
    Public Property TopMm As Double = 15
    Public Property WidthMm As Double = 180
    Public Property HeightMm As Double = 40
    Public Property PaddingMm As Double = 3
    Public Property ShowFrame As Boolean = True
    ''' <summary>
    ''' Color.ToArgb packs alpha, red, green and blue into one Integer, so each colour is a single
    ''' number.
    ''' </summary>
    Public Property FrameColorArgb As Integer = System.Drawing.Color.FromArgb(90, 90, 90).ToArgb()
    Public Property FrameWidthMm As Double = 0.35
    Public Property BackgroundColorArgb As Integer = System.Drawing.Color.White.ToArgb()
    Public Property ShowTitle As Boolean = True
    Public Property TitleText As String = "OMR ANSWER SHEET"
    Public Property TitleHeightMm As Double = 8
    Public Property TitleFontName As String = "Segoe UI"
    Public Property TitleFontSizeMm As Double = 3
    Public Property TitleBold As Boolean = True
    Public Property TitleColorArgb As Integer = System.Drawing.Color.FromArgb(35, 35, 35).ToArgb()
    ''' <summary>
    ''' Each instance starts with its own empty list, so Fields is non-null unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Public Property Fields As New List(Of OMRHeaderFieldLayoutItem)()

End Class
